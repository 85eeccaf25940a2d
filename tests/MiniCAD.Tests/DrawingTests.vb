Imports MiniCAD.Commands
Imports MiniCAD.Drawing
Imports MiniCAD.DXF
Imports MiniCAD.Entities
Imports MiniCAD.Localization

''' <summary>Draw and modify commands on the canvas, fed their points as the coordinate entry and the mouse do.</summary>
Public Class DrawingTests
    Inherits IsolatedUserFolder

    Private ReadOnly _canvas As New DrawingCanvas()

    ''' <summary>A point typed in the coordinate entry (relative to the last point once there is one).</summary>
    Private Sub Typed(x As Double, y As Double)
        _canvas.InjectPoint(_canvas.ResolveTypedPoint(x, y))
    End Sub

    ''' <summary>A left click (press and release) at a drawing point.</summary>
    Private Sub Click(x As Single, y As Single)
        Dim cmd = _canvas.CurrentCommand
        _canvas.InjectPoint(New PointF(x, y))
        cmd.OnMouseUp(New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0), New PointF(x, y))
    End Sub

    <Fact>
    Public Sub Circle_takes_its_radius_from_the_typed_point()
        _canvas.ActivateCommand(New DrawCircleCommand(_canvas))
        Typed(0, 0)
        Typed(50, 0)

        Dim circle = _canvas.Document.Entities.OfType(Of CircleEntity)().Single()
        Assert.Equal(50.0, circle.Radius, 3)
    End Sub

    <Fact>
    Public Sub Rectangle_takes_its_rotation_from_the_typed_confirming_point()
        _canvas.ActivateCommand(New DrawRectangleCommand(_canvas))
        Typed(-400, 100)
        Typed(100, 50)
        Typed(100, -50)

        Dim rect = _canvas.Document.Entities.OfType(Of PolylineEntity)().Single()
        Assert.Equal({New PointF(-400, 100), New PointF(-300, 100), New PointF(-300, 150), New PointF(-400, 150)}, rect.Vertices)
    End Sub

    <Fact>
    Public Sub A_vertical_linear_dimension_lies_at_the_cursor()
        _canvas.ActivateCommand(New DrawDimensionCommand(_canvas, New DimensionStyle With {.DimType = DimensionType.Lineare}))
        _canvas.InjectPoint(New PointF(7000, 2000))
        _canvas.InjectPoint(New PointF(7000, 0))
        _canvas.InjectPoint(New PointF(8000, 1000))

        Dim dimension = _canvas.Document.Entities.OfType(Of DimensionEntity)().Single()
        Assert.False(dimension.LinearIsHorizontal)
        Dim a As PointF, b As PointF
        dimension.GetOffsetDimLine(a, b)
        Assert.Equal({8000.0F, 8000.0F}, {a.X, b.X})
    End Sub

    <Fact>
    Public Sub A_3D_box_stands_on_the_floor()
        _canvas.ActivateCommand(New DrawBox3DCommand(_canvas))
        Ui.WhenShown(Of DimensionDialog3D)(
            Sub(d)
                Ui.Find(Of NumericUpDown)(d).Value = 100
                Ui.Click(d, Loc.T("Common_OK"))
            End Sub)
        Typed(0, 0)
        Typed(200, 100)

        Dim box = _canvas.Document.Entities.OfType(Of BoxEntity3D)().Single()
        Assert.Equal(UnitsSystem.ToInternalMm(100, _canvas.Document.Units), box.Height, 3)
        Assert.Equal({100.0, 50.0, box.Height / 2}, {box.CenterX, box.CenterY, box.CenterZ})
    End Sub

    <Fact>
    Public Sub Undo_takes_back_exactly_the_last_command_and_redo_replays_it()
        _canvas.ActivateCommand(New DrawRectangleCommand(_canvas))
        Typed(0, 0)
        Typed(100, 50)
        Typed(100, 0)
        _canvas.ActivateCommand(New MoveCommand(_canvas))
        Click(0, 25)
        Click(1000, 25)
        Dim firstX = Function() _canvas.Document.Entities.OfType(Of PolylineEntity)().Single().Vertices(0).X
        Assert.Equal(1000.0F, firstX())

        Assert.True(_canvas.Undo())
        Assert.Equal(0.0F, firstX())
        Assert.True(_canvas.Redo())
        Assert.Equal(1000.0F, firstX())
        Assert.True(_canvas.Undo())
        Assert.True(_canvas.Undo())
        Assert.Empty(_canvas.Document.Entities)
    End Sub

    <Fact>
    Public Sub Paste_from_AutoCAD_reads_a_poly_polyline_record_with_two_polylines()
        ' EMR_POLYPOLYLINE16 after its 8-byte header: bounds, 2 polylines, 5 points, counts 2 and 3, points.
        Dim data As New List(Of Byte)
        For Each v In {0, 0, 100, 100, 2, 5, 2, 3}
            data.AddRange(BitConverter.GetBytes(v))
        Next
        For Each v As Short In {0, 0, 10, 0, 20, 20, 30, 20, 30, 30}
            data.AddRange(BitConverter.GetBytes(v))
        Next
        Dim importer As New EmfGeometryExtractor()
        Dim buffer = Runtime.InteropServices.Marshal.AllocHGlobal(data.Count)
        Try
            Runtime.InteropServices.Marshal.Copy(data.ToArray(), 0, buffer, data.Count)
            Ui.CallPrivate(importer, "OnRecord", CType(90, Imaging.EmfPlusRecordType), 0, data.Count, buffer, Nothing)
        Finally
            Runtime.InteropServices.Marshal.FreeHGlobal(buffer)
        End Try

        Dim entities = DirectCast(importer.GetType().GetField("_entities", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(importer), List(Of EntityBase))
        Assert.Equal(2, entities.Count)
        Assert.IsType(Of LineEntity)(entities(0))
        Assert.Equal(3, DirectCast(entities(1), PolylineEntity).Vertices.Count)
    End Sub
End Class
