Imports MiniCAD.Commands
Imports MiniCAD.Drawing
Imports MiniCAD.DXF
Imports MiniCAD.Entities
Imports MiniCAD.Localization

''' <summary>Draw and modify commands on the canvas, fed their points as the coordinate entry and the mouse do.</summary>
Public Class DrawingTests
    Inherits IsolatedUserFolder

    ''' <summary>
    ''' A new canvas is made for each test, since xUnit creates one instance per test.
    ''' </summary>
    Private ReadOnly _canvas As New DrawingCanvas()

    ''' <summary>A point typed in the coordinate entry (relative to the last point once there is one).</summary>
    Private Sub Typed(x As Double, y As Double)
        ' After a first point, ResolveTypedPoint adds the typed offset to the last point. In the
        ' rectangle test, (100,50) typed after (-400,100) resolves to (-300,150).
        _canvas.InjectPoint(_canvas.ResolveTypedPoint(x, y))
    End Sub

    ''' <summary>Presses OK (or the named button) on the next dialog the command opens.</summary>
    Private Shared Sub Confirm(Optional button As String = "Common_OK", Optional fill As Action(Of Form) = Nothing)
        ' The type is only Form, so the answer goes to whichever dialog the command opens next.
        Ui.Confirm(Of Form)(button, fill)
    End Sub

    Private Sub Key(k As Keys)
        ' The key goes straight to the current command's handler and bypasses the canvas, so a
        ' command must be active.
        _canvas.CurrentCommand.OnKeyDown(New KeyEventArgs(k))
    End Sub

    Private Function Drawn(Of T As EntityBase)() As T
        ' Single throws on zero or several entities of the type, so each test draws one entity of
        ' each kind it checks.
        Return _canvas.Document.Entities.OfType(Of T)().Single()
    End Function

    ''' <summary>A left click (press and release) at a drawing point.</summary>
    Private Sub Click(x As Single, y As Single)
        ' The command is captured before the point is injected, so the release reaches the command
        ' that got the press.
        Dim cmd = _canvas.CurrentCommand
        _canvas.InjectPoint(New PointF(x, y))
        ' The screen position is zero, and the drawing point is passed separately, since the
        ' command reads that argument.
        cmd.OnMouseUp(New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0), New PointF(x, y))
    End Sub

    <Fact>
    Public Sub Circle_takes_its_radius_from_the_typed_point()
        _canvas.ActivateCommand(New DrawCircleCommand(_canvas))
        Typed(0, 0)
        ' (50,0) is relative to the centre (0,0), so the point lies 50 away, and that distance is
        ' the radius.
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
        ' The corners run counter-clockwise from the first point, and the rectangle stays
        ' axis-aligned, 100 wide and 50 high.
        Assert.Equal({New PointF(-400, 100), New PointF(-300, 100), New PointF(-300, 150), New PointF(-400, 150)}, rect.Vertices)
    End Sub

    <Fact>
    Public Sub A_vertical_linear_dimension_lies_at_the_cursor()
        _canvas.ActivateCommand(New DrawDimensionCommand(_canvas, New DimensionStyle With {.DimType = DimensionType.Lineare}))
        _canvas.InjectPoint(New PointF(7000, 2000))
        _canvas.InjectPoint(New PointF(7000, 0))
        ' Both measured points share x=7000, so the dimension is vertical, and the cursor's x of
        ' 8000 places the dimension line.
        _canvas.InjectPoint(New PointF(8000, 1000))

        Dim dimension = _canvas.Document.Entities.OfType(Of DimensionEntity)().Single()
        Assert.False(dimension.LinearIsHorizontal)
        Dim a As PointF, b As PointF
        dimension.GetOffsetDimLine(a, b)
        Assert.Equal({8000.0F, 8000.0F}, {a.X, b.X})

        ' Written to DXF and opened again, both extension lines run from the measured points
        ' (plus the gap) to just past the dimension line (the overshoot).
        Dim dxf = Path.Combine(UserFolder, "quota.dxf")
        Call New DxfWriter().WriteFile(dxf, _canvas.Document)
        Dim reopened As New DrawingDocument()
        Call New DxfReader().ReadFile(dxf, reopened)
        ' The horizontal lines after reloading are the two extension lines, since the dimension
        ' line itself is vertical.
        Dim extensions = reopened.Entities.OfType(Of LineEntity)().Where(Function(l) l.StartPoint.Y = l.EndPoint.Y)
        ' Each runs from 7000 plus a gap of 1 to 8000 plus an overshoot of 1.5, for the points at
        ' y=2000 and y=0 alike.
        Assert.Equal({7001.0F, 8001.5F, 7001.0F, 8001.5F}, extensions.SelectMany(Function(l) {l.StartPoint.X, l.EndPoint.X}))
        ' The label reads along the dimension line, and both arrowheads lie on the line between its ends.
        Assert.Equal(90.0, reopened.Entities.OfType(Of TextEntity)().Single().RotationDeg, 3)
        ' The arrowheads must stay between the measured ends, y=0 and y=2000.
        Assert.All(reopened.Entities.OfType(Of PolylineEntity)().SelectMany(Function(p) p.Vertices), Sub(v) Assert.InRange(v.Y, 0.0F, 2000.0F))
    End Sub

    <Fact>
    Public Sub A_3D_box_stands_on_the_floor()
        _canvas.ActivateCommand(New DrawBox3DCommand(_canvas))
        Ui.WhenShown(Of DimensionDialog3D)(
            Sub(d)
                ' The height is typed in document units and is compared below after conversion to
                ' internal millimetres.
                Ui.Find(Of NumericUpDown)(d).Value = 100
                Ui.Click(d, Loc.T("Common_OK"))
            End Sub)
        Typed(0, 0)
        Typed(200, 100)

        Dim box = _canvas.Document.Entities.OfType(Of BoxEntity3D)().Single()
        Assert.Equal(UnitsSystem.ToInternalMm(100, _canvas.Document.Units), box.Height, 3)
        ' The corners (0,0) and (0,0)+(200,100) give the centre (100,50), and a centre Z of half
        ' the height puts the box's base at zero.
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
        ' The move shifted the rectangle by 1000, taking its first vertex from x=0 to x=1000.
        Assert.Equal(1000.0F, firstX())

        Assert.True(_canvas.Undo())
        Assert.Equal(0.0F, firstX())
        Assert.True(_canvas.Redo())
        Assert.Equal(1000.0F, firstX())
        ' Each command is one undo step: the first Undo reverts the move and the second removes
        ' the rectangle.
        Assert.True(_canvas.Undo())
        Assert.True(_canvas.Undo())
        Assert.Empty(_canvas.Document.Entities)
    End Sub

    <Fact>
    Public Sub Paste_from_AutoCAD_reads_a_poly_polyline_record_with_two_polylines()
        ' EMR_POLYPOLYLINE16 after its 8-byte header: bounds, 2 polylines, 5 points, counts 2 and 3, points.
        Dim data As New List(Of Byte)
        ' The header fields are 32-bit integers: the bounds (0,0,100,100), 2 polylines, 5 points
        ' in all, then 2 and 3 points per polyline.
        For Each v In {0, 0, 100, 100, 2, 5, 2, 3}
            data.AddRange(BitConverter.GetBytes(v))
        Next
        ' The points are 16-bit pairs: (0,0),(10,0) for the first polyline and
        ' (20,20),(30,20),(30,30) for the second.
        For Each v As Short In {0, 0, 10, 0, 20, 20, 30, 20, 30, 30}
            data.AddRange(BitConverter.GetBytes(v))
        Next
        Dim importer As New EmfGeometryExtractor()
        ' OnRecord reads from an unmanaged pointer, so the bytes are copied into a native buffer,
        ' which is freed in Finally even if the call throws.
        Dim buffer = Runtime.InteropServices.Marshal.AllocHGlobal(data.Count)
        Try
            Runtime.InteropServices.Marshal.Copy(data.ToArray(), 0, buffer, data.Count)
            ' Record type 90 is the one named in the comment above, and the length passed is the
            ' whole buffer.
            Ui.CallPrivate(importer, "OnRecord", CType(90, Imaging.EmfPlusRecordType), 0, data.Count, buffer, Nothing)
        Finally
            Runtime.InteropServices.Marshal.FreeHGlobal(buffer)
        End Try

        Dim entities = DirectCast(importer.GetType().GetField("_entities", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(importer), List(Of EntityBase))
        Assert.Equal(2, entities.Count)
        ' A two-point polyline comes out as a line, while the three-point one stays a polyline.
        Assert.IsType(Of LineEntity)(entities(0))
        Assert.Equal(3, DirectCast(entities(1), PolylineEntity).Vertices.Count)
    End Sub

    <Fact>
    Public Sub Line_arc_and_polyline_take_their_points()
        _canvas.ActivateCommand(New DrawLineCommand(_canvas))
        _canvas.InjectPoint(New PointF(0, 0))
        _canvas.InjectPoint(New PointF(300, 400))
        Dim line = Drawn(Of LineEntity)()
        Assert.Equal({New PointF(0, 0), New PointF(300, 400)}, {line.StartPoint, line.EndPoint})

        _canvas.ActivateCommand(New DrawArcCommand(_canvas))
        _canvas.InjectPoint(New PointF(0, 0))
        _canvas.InjectPoint(New PointF(100, 0))
        _canvas.InjectPoint(New PointF(0, 100))
        Dim arc = Drawn(Of ArcEntity)()
        ' Centre (0,0), start (100,0) and end (0,100) give radius 100, from 0° to 90°. The end
        ' angle is rounded because it comes from float trigonometry.
        Assert.Equal({100.0, 0.0, 90.0}, {arc.Radius, arc.StartAngleDeg, Math.Round(arc.EndAngleDeg, 3)})

        _canvas.ActivateCommand(New DrawPolylineCommand(_canvas))
        For Each p In {New PointF(0, 0), New PointF(100, 0), New PointF(100, 100)}
            _canvas.InjectPoint(p)
        Next
        ' The polyline stays open to more points until Return ends it.
        Key(Keys.Return)
        Assert.Equal(3, Drawn(Of PolylineEntity)().Vertices.Count)
    End Sub

    <Fact>
    Public Sub Polygon_takes_the_typed_number_as_its_side_and_text_its_dialog()
        ' The 4 answers the sides dialog that the polygon command opens.
        Confirm("Common_OK", Sub(f) Ui.Find(Of TextBox)(f).Text = "4")
        _canvas.ActivateCommand(New DrawPolygonCommand(_canvas))
        _canvas.InjectPoint(New PointF(0, 0))
        For Each c In "100"
            ' The side length is typed as characters through the key handler, and Return then ends
            ' the entry.
            _canvas.CurrentCommand.OnKeyPress(New KeyPressEventArgs(c))
        Next
        Key(Keys.Return)
        Dim square = Drawn(Of PolylineEntity)()
        Assert.Equal(4, square.Vertices.Count)
        Dim side = Math.Sqrt((square.Vertices(1).X - square.Vertices(0).X) ^ 2 + (square.Vertices(1).Y - square.Vertices(0).Y) ^ 2)
        ' The typed 100 is in document units, so the side is compared after conversion, to one
        ' decimal.
        Assert.Equal(UnitsSystem.ToInternalMm(100, _canvas.Document.Units), side, 1)

        Confirm("Common_OK", Sub(f) Ui.Find(Of TextBox)(f).Text = "Cucina")
        _canvas.ActivateCommand(New DrawTextCommand(_canvas))
        _canvas.InjectPoint(New PointF(50, 60))
        Dim text = Drawn(Of TextEntity)()
        Assert.Equal("Cucina", text.TextContent)
        Assert.Equal(New PointF(50, 60), text.InsertionPoint)
    End Sub

    <Fact>
    Public Sub A_wall_takes_doors_and_a_window()
        Confirm()
        _canvas.ActivateCommand(New DrawWallCommand(_canvas))
        _canvas.InjectPoint(New PointF(0, 0))
        _canvas.InjectPoint(New PointF(6000, 0))
        ' A second dialog opens during the wall, and Enter ends the wall after both points.
        Confirm()
        Key(Keys.Enter)
        Dim wall = Drawn(Of WallEntity)()
        Assert.Equal({New PointF(0, 0), New PointF(6000, 0)}, wall.Centerline)

        For Each kind In {DoorType.SingleLeaf, DoorType.DoubleLeaf}
            _canvas.ActivateCommand(New DrawDoorCommand(_canvas, kind))
            ' Doors are placed on the wall's centreline, at x=1500 and x=3000. The same point is
            ' given again after the dialog.
            _canvas.InjectPoint(New PointF(If(kind = DoorType.SingleLeaf, 1500, 3000), 0))
            Confirm()
            _canvas.InjectPoint(New PointF(If(kind = DoorType.SingleLeaf, 1500, 3000), 0))
        Next
        Dim doors = _canvas.Document.Entities.OfType(Of DoorEntity)().ToList()
        Assert.Equal({New PointF(1500, 0), New PointF(3000, 0)}, doors.Select(Function(d) d.InsertionPoint))

        _canvas.ActivateCommand(New DrawWindowCommand(_canvas))
        _canvas.InjectPoint(New PointF(4500, 0))
        Confirm()
        _canvas.InjectPoint(New PointF(4500, 0))
        Assert.Single(_canvas.Document.Entities.OfType(Of WindowEntity)())
    End Sub

    <Fact>
    Public Sub Sphere_cylinder_and_cone_take_centre_radius_and_height()
        _canvas.ActivateCommand(New DrawSphere3DCommand(_canvas))
        _canvas.InjectPoint(New PointF(0, 0))
        _canvas.InjectPoint(New PointF(50, 0))
        Assert.Equal(50.0, Drawn(Of SphereEntity3D)().Radius, 3)

        For Each cmd As CommandBase In {New DrawCylinder3DCommand(_canvas), New DrawCone3DCommand(_canvas)}
            _canvas.ActivateCommand(cmd)
            _canvas.InjectPoint(New PointF(500, 0))
            Confirm("Common_OK", Sub(f) Ui.Find(Of NumericUpDown)(f).Value = 30)
            ' The centre (500,0) and the point (520,0) give radius 20. The height of 30 set in the
            ' dialog is in document units.
            _canvas.InjectPoint(New PointF(520, 0))
        Next
        Dim height = UnitsSystem.ToInternalMm(30, _canvas.Document.Units)
        Assert.Equal({20.0, height}, {Drawn(Of CylinderEntity3D)().Radius, Drawn(Of CylinderEntity3D)().Height})
        Assert.Equal({20.0, height}, {Drawn(Of ConeEntity3D)().Radius, Drawn(Of ConeEntity3D)().Height})
    End Sub

    <Fact>
    Public Sub A_room_becomes_a_block_with_its_outline_and_name()
        Confirm("DrawLocaleCommand_Button_Insert", Sub(f) Ui.Find(Of TextBox)(f).Text = "Cucina")
        _canvas.ActivateCommand(New DrawLocaleCommand(_canvas))
        For Each p In {New PointF(0, 0), New PointF(4000, 0), New PointF(4000, 3000), New PointF(0, 3000)}
            _canvas.InjectPoint(p)
        Next
        Key(Keys.Enter)
        ' After Enter closes the four-corner outline, this point is the one more step the command
        ' takes.
        _canvas.InjectPoint(New PointF(2000, 1500))

        Dim room = Drawn(Of BlockReference)()
        ' The room becomes one block holding the outline polyline with its four corners and one
        ' text with the name typed in the dialog.
        Assert.Equal(4, room.Definition.Entities.OfType(Of PolylineEntity)().Single().Vertices.Count)
        Assert.Equal("Cucina", room.Definition.Entities.OfType(Of TextEntity)().Single().TextContent)
    End Sub

    <Fact>
    Public Sub An_angular_dimension_takes_its_style_from_the_dimension_styles_dialog()
        Ui.WhenShown(Of MiniCAD.Forms.DimensionStyleDialog)(
            Sub(d)
                ' Among the combo boxes beside the first one, the one offering the localized
                ' Angular item is chosen and set to it.
                Ui.Find(Of ComboBox)(d).Parent.Controls.OfType(Of ComboBox)().First(Function(c) c.Items.Contains(Loc.T("DimensionStyleDialog_Type_Angular"))).SelectedItem = Loc.T("DimensionStyleDialog_Type_Angular")
                Ui.Click(d, Loc.T("Common_OK"))
            End Sub)
        _canvas.ActivateCommand(New DrawDimensionCommand(_canvas))
        For Each p In {New PointF(0, 0), New PointF(100, 0), New PointF(0, 100), New PointF(40, 40)}
            _canvas.InjectPoint(p)
        Next

        Dim angle = _canvas.Document.Entities.OfType(Of DimensionEntity)().Single()
        Assert.Equal(DimensionType.Angolare, angle.DimType)
        ' The first three points are stored as the vertex and the two arm points. The fourth
        ' point, (40,40), is not among them.
        Assert.Equal({New PointF(0, 0), New PointF(100, 0), New PointF(0, 100)}, {angle.Point1, angle.Point2, angle.Point3})
    End Sub
End Class
