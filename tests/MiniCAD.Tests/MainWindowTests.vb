Imports MiniCAD.Commands
Imports MiniCAD.Drawing
Imports MiniCAD.DXF
Imports MiniCAD.Entities
Imports MiniCAD.Forms
Imports MiniCAD.Licensing
Imports MiniCAD.Localization

''' <summary>View and file jobs through the main window's own handlers, as its menus and toolbar call them.</summary>
Public Class MainWindowTests
    Inherits IsolatedUserFolder

    Private ReadOnly _main As MainForm
    Private ReadOnly _canvas As DrawingCanvas

    ''' <summary>
    ''' Each test gets a shown main window holding a line from the origin to (4000,3000) and a
    ''' circle of radius 500 on that line's midpoint (2000,1500).
    ''' </summary>
    Public Sub New()
        ' This keeps the missing-key warning from coming up while the window is shown.
        AppSettings.SuppressNoOpenAiKeyWarning = True
        _main = MainForm.Instance
        _main.Show()
        _canvas = Ui.Find(Of DrawingCanvas)(_main)
        _canvas.Document.AddEntity(New LineEntity(New PointF(0, 0), New PointF(4000, 3000)) With {.Layer = "Layout"})
        _canvas.Document.AddEntity(New CircleEntity(New PointF(2000, 1500), 500) With {.Layer = "Layout"})
    End Sub

    Protected Overrides Sub Cleanup()
        LicenseGate.IsDemoMode = False
        ' IsModified is cleared before Dispose so that closing does not ask about unsaved changes,
        ' as it does in the OnNew test.
        _canvas.Document.IsModified = False
        _main.Dispose()
    End Sub

    Private Sub Handler(name As String)
        ' The handler receives the window as sender and EventArgs.Empty, the same (sender, e)
        ' shape as a menu click.
        Ui.CallPrivate(_main, name, _main, EventArgs.Empty)
    End Sub

    Private Function Field(Of T)(name As String) As T
        Return Ui.PrivateField(Of T)(_main, name)
    End Function

    <Fact>
    Public Sub Zoom_all_in_out_and_window_and_pan_move_the_view()
        Dim vp = _canvas.Viewport
        ' Fit must bring both ends of the line inside the canvas; its scale is the baseline for
        ' the zoom checks.
        Handler("OnZoomFit")
        Dim fitted = vp.Scale
        Assert.True(vp.WorldToScreen(New PointF(0, 0)).X >= 0)
        Assert.True(vp.WorldToScreen(New PointF(4000, 3000)).X <= _canvas.Width)
        Handler("OnZoomIn")
        Assert.True(vp.Scale > fitted)
        Handler("OnZoomOut")
        Handler("OnZoomOut")
        ' One zoom in followed by two zoom outs leaves the scale below the fitted one.
        Assert.True(vp.Scale < fitted)

        _canvas.ActivateCommand(New ZoomWindowCommand(_canvas))
        ' The first corner is injected, and the second arrives as a mouse-up; if the command is
        ' still current after that, the second corner is injected as well.
        _canvas.InjectPoint(New PointF(1500, 1000))
        _canvas.CurrentCommand.OnMouseUp(New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0), New PointF(2500, 2000))
        If TypeOf _canvas.CurrentCommand Is ZoomWindowCommand Then _canvas.InjectPoint(New PointF(2500, 2000))
        ' The window (1500,1000)-(2500,2000) is centred on (2000,1500), so that point must land
        ' within 5 pixels of the canvas's horizontal centre.
        Dim centre = vp.WorldToScreen(New PointF(2000, 1500))
        Assert.InRange(centre.X, _canvas.Width / 2.0F - 5, _canvas.Width / 2.0F + 5)
        Assert.True(vp.Scale > fitted)

        Dim before = vp.WorldToScreen(New PointF(0, 0))
        _canvas.ActivateCommand(New PanCommand(_canvas))
        Dim pan = _canvas.CurrentCommand
        ' A drag from screen (100,100) to (150,120) should shift the origin's screen position by
        ' (50,20).
        pan.OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, 100, 100, 0), vp.ScreenToWorld(100, 100))
        pan.OnMouseMove(New MouseEventArgs(MouseButtons.Left, 1, 150, 120, 0), vp.ScreenToWorld(150, 120))
        pan.OnMouseUp(New MouseEventArgs(MouseButtons.Left, 1, 150, 120, 0), vp.ScreenToWorld(150, 120))
        Dim after = vp.WorldToScreen(New PointF(0, 0))
        Assert.Equal(50.0F, after.X - before.X, 1)
        Assert.Equal(20.0F, after.Y - before.Y, 1)
    End Sub

    <Fact>
    Public Sub Grid_snap_and_osnap_toggles_and_the_units_and_scale_combos()
        ' The current states are kept, since each toggle only flips its setting.
        Dim grid = _canvas.Grid.GridVisible, snap = _canvas.Grid.SnapEnabled, osnap = _canvas.Osnap.OsnapEnabled
        Handler("OnToggleGrid")
        Handler("OnToggleSnap")
        Handler("OnToggleOsnap")
        Assert.Equal({Not grid, Not snap, Not osnap}, {_canvas.Grid.GridVisible, _canvas.Grid.SnapEnabled, _canvas.Osnap.OsnapEnabled})

        Dim units = Field(Of ToolStripComboBox)("_cboUnits")
        ' The combo index is found from UnitsSystem.AllUnits, so the combo's order is assumed to
        ' match that array.
        units.SelectedIndex = Array.IndexOf(UnitsSystem.AllUnits(), DrawingUnits.Millimeters)
        Assert.Equal(DrawingUnits.Millimeters, _canvas.Document.Units)

        Dim scale = Field(Of ToolStripComboBox)("_cboScale")
        ' "2.50000" is committed as 2.5, and the box text is rewritten in its short form "2.5".
        scale.Text = "2.50000"
        Ui.CallPrivate(_main, "CommitMenuScale")
        Assert.Equal(2.5, _canvas.Document.DrawingScale)
        Assert.Equal("2.5", scale.Text)
        ' Text that is not a number brings up the scale box and leaves the scale at 2.5.
        scale.Text = "abc"
        Dim refused = Ui.AnswerMessageBox(DialogResult.OK)
        Ui.CallPrivate(_main, "CommitMenuScale")
        Assert.Equal(Loc.T("MainForm_Msg_ScaleDialogTitle"), refused())
        Assert.Equal(2.5, _canvas.Document.DrawingScale)
    End Sub

    <Fact>
    Public Sub Select_all_then_save_as_dxf_and_open_it_again()
        Handler("OnSelectAll")
        ' Select all picks the two entities added in the constructor.
        Assert.Equal(2, _canvas.SelectedEntities.Count)
        ' The degree sign and the accented letter check that text outside ASCII survives the save
        ' and reopen.
        _canvas.Document.AddEntity(New TextEntity(New PointF(0, 0), "Altezza 90° è", 100))

        ' Saving needs a verified licence: the test begins behind the gate.
        LicenseGate.IsDemoMode = False
        Dim dxf = Path.Combine(UserFolder, "pianta.dxf")
        Ui.AnswerFileDialog(dxf, Loc.T("MainForm_Dialog_SaveDxfTitle"))
        Handler("OnSaveDxf")
        Assert.True(File.Exists(dxf))

        ' Cleared so that OnOpen does not stop to ask about unsaved changes.
        _canvas.Document.IsModified = False
        Ui.AnswerFileDialog(dxf, Loc.T("MainForm_Dialog_OpenFileTitle"))
        Handler("OnOpen")
        Assert.Equal(dxf, _canvas.Document.FileName)
        Assert.Equal(500.0, _canvas.Document.Entities.OfType(Of CircleEntity)().Single().Radius, 3)
        Assert.Single(_canvas.Document.Entities.OfType(Of LineEntity)())
        Assert.Equal("Altezza 90° è", _canvas.Document.Entities.OfType(Of TextEntity)().Single().TextContent)

        ' A DXF from another program: a polyline with a quarter-circle bulge, an MTEXT in two
        ' chunks, a MESH triangle, and a polyface mesh with a quad face then a triangle face.
        Dim other = Path.Combine(UserFolder, "altro.dxf")
        ' Code 70 = 192 sets the DXF vertex flags 64 and 128, marking a polyface mesh vertex with
        ' coordinates.
        Dim location = Function(x As String, y As String) {"0", "VERTEX", "8", "0", "10", x, "20", y, "30", "0", "70", "192"}
        ' The bulge 0.41421356 is tan(22.5°), a quarter of a 90-degree arc; on the chord
        ' (0,0)-(10,0) that gives radius 10/√2 ≈ 7.071 about (5,5), so the arc dips to y = 5 -
        ' 7.071 ≈ -2.071. The MESH face uses vertices 0, 1, 2, and the polyface faces use 1-based
        ' indices 1-2-3-4 and 1-3-4.
        File.WriteAllText(other, String.Join(vbLf, {"0", "SECTION", "2", "ENTITIES",
            "0", "LWPOLYLINE", "8", "0", "90", "2", "70", "0", "10", "0", "20", "0", "42", "0.41421356", "10", "10", "20", "0",
            "0", "MTEXT", "8", "0", "10", "0", "20", "0", "40", "10", "3", "Prima parte, ", "1", "seconda parte",
            "0", "MESH", "8", "0", "92", "3", "10", "0", "20", "0", "30", "0", "10", "10", "20", "0", "30", "0", "10", "0", "20", "10", "30", "0",
            "93", "4", "90", "3", "90", "0", "90", "1", "90", "2",
            "0", "POLYLINE", "8", "0", "66", "1", "70", "64"}.
            Concat(location("0", "0")).Concat(location("10", "0")).Concat(location("10", "10")).Concat(location("0", "10")).
            Concat({"0", "VERTEX", "8", "0", "70", "128", "71", "1", "72", "2", "73", "3", "74", "4",
                    "0", "VERTEX", "8", "0", "70", "128", "71", "1", "72", "3", "73", "4",
                    "0", "SEQEND", "0", "ENDSEC", "0", "EOF"})))
        Ui.AnswerFileDialog(other, Loc.T("MainForm_Dialog_OpenFileTitle"))
        Handler("OnOpen")
        Dim polylines = _canvas.Document.Entities.OfType(Of PolylineEntity)().ToList()
        Dim arc = polylines.Single(Function(p) Not p.IsClosed).Vertices
        Assert.Equal(10.0, arc.Last().X, 3)
        Assert.Equal(0.0, arc.Last().Y, 3)
        Assert.Equal(5.0 - 50.0 ^ 0.5, arc.Min(Function(v) v.Y), 2)
        ' The closed polyline comes from the MESH triangle on (0,0), (10,0) and (0,10).
        Assert.Equal({New PointF(0, 0), New PointF(10, 0), New PointF(0, 10)}, polylines.Single(Function(p) p.IsClosed).Vertices)
        Assert.Equal("Prima parte, seconda parte", _canvas.Document.Entities.OfType(Of TextEntity)().Single().TextContent)
        ' The polyface gives one quad face and one triangle face, in file order.
        Assert.Equal({4, 3}, _canvas.Document.Entities.OfType(Of Wire3DEntity)().SelectMany(Function(w) w.Faces).Select(Function(f) f.Xs.Length))
    End Sub

    <Fact>
    Public Sub New_asks_about_unsaved_changes_and_starts_an_empty_drawing()
        _canvas.Document.IsModified = True
        ' No discards the changes, and the new drawing starts empty.
        Dim asked = Ui.AnswerMessageBox(DialogResult.No)
        Handler("OnNew")
        Assert.Equal(Loc.T("MainForm_Title_NewDrawing"), asked())
        Assert.Empty(_canvas.Document.Entities)

        ' Cancel keeps the drawing.
        _canvas.Document.AddEntity(New LineEntity(New PointF(0, 0), New PointF(1, 1)))
        Ui.AnswerMessageBox(DialogResult.Cancel)
        Handler("OnNew")
        Assert.Single(_canvas.Document.Entities)

        ' Closing: Yes with the save dialog cancelled keeps the window and the unsaved drawing.
        LicenseGate.IsDemoMode = False
        _canvas.Document.IsModified = True
        Ui.AnswerMessageBox(DialogResult.Yes)
        Ui.WhenShown(Of Form)(Sub(f) Ui.Click(f, "Cancel"), Loc.T("MainForm_Dialog_SaveDwgTitle"))
        _main.Close()
        Assert.False(_main.IsDisposed)
        Assert.True(_canvas.Document.IsModified)
    End Sub

    <Fact>
    Public Sub Save_project_writes_a_dwg_and_export_writes_png_and_pdf()
        LicenseGate.IsDemoMode = False
        ' Units and scale are set so they can be checked after the DWG is read back.
        _canvas.Document.Units = DrawingUnits.Meters
        _canvas.Document.DrawingScale = 50
        Dim dwg = Path.Combine(UserFolder, "pianta.dwg")
        Ui.AnswerFileDialog(dwg, Loc.T("MainForm_Dialog_SaveDwgTitle"))
        Handler("OnSave")
        Assert.Equal(dwg, _canvas.Document.FileName)
        Dim reopened As New DrawingDocument()
        Assert.True(New DwgImporter().Import(dwg, reopened, Nothing))
        Assert.Equal(2, reopened.Entities.Count)
        Assert.Equal(DrawingUnits.Meters, reopened.Units)
        Assert.Equal(50.0, reopened.DrawingScale)

        ' OnExport is run once for each name; the PNG and the PDF differ only in the name the
        ' dialog returns.
        For Each name In {"pianta.png", "pianta.pdf"}
            Ui.AnswerFileDialog(Path.Combine(UserFolder, name), Loc.T("MainForm_Dialog_ExportAllTitle"))
            Handler("OnExport")
        Next
        Using png = Image.FromFile(Path.Combine(UserFolder, "pianta.png"))
            Assert.True(png.Width > 0)
        End Using
        ' A PDF file starts with the "%PDF" header.
        Assert.StartsWith("%PDF", File.ReadAllText(Path.Combine(UserFolder, "pianta.pdf")))
    End Sub

    <Fact>
    Public Sub Export_area_image_saves_the_picked_area_at_the_asked_size()
        ' OK is pressed with the dialog's defaults.
        Ui.WhenShown(Of ExportResolutionDialog)(Sub(d) Ui.Click(d, Loc.T("Common_OK")))
        Handler("OnExportAreaImage")
        Dim png = Path.Combine(UserFolder, "area.png")
        Ui.AnswerFileDialog(png, Loc.T("MainForm_Dialog_ExportImageTitle"))
        ' With those defaults, the 4000 by 2000 area is expected to come out as a 4000 by 2000
        ' pixel image.
        _canvas.InjectPoint(New PointF(0, 0))
        _canvas.InjectPoint(New PointF(4000, 2000))

        Using img = Image.FromFile(png)
            Assert.Equal(4000, img.Width)
            Assert.Equal(2000, img.Height)
        End Using
    End Sub

    <Fact>
    Public Sub Import_dwg_as_block_places_the_file_as_one_block()
        Dim dwg = Path.Combine(UserFolder, "tavolo.dwg")
        ' The block file holds a line along X from (0,0) to (600,0) and one up from (600,0) to
        ' (600,600).
        Ui.WriteDwg(dwg, New LineEntity(New PointF(0, 0), New PointF(600, 0)) With {.Layer = "Layout"}, New LineEntity(New PointF(600, 0), New PointF(600, 600)) With {.Layer = "Layout"})

        Ui.AnswerFileDialog(dwg, Loc.T("InsertDwgAsBlockCommand_FileDialog_Title"))
        Handler("OnImportDwgAsBlock")
        ' Six presses of R turn it by 90 degrees: the preview shows the first line going up from
        ' the cursor and the second going left from its end, as the placed reference will.
        For i = 1 To 6
            _canvas.CurrentCommand.OnKeyDown(New KeyEventArgs(Keys.R))
        Next
        ' At scale 0.1 the 600-unit lines are 60 pixels long, so the preview fits inside the
        ' bitmap.
        _canvas.Viewport.Scale = 0.1
        Dim at = _canvas.Viewport.ScreenToWorld(_canvas.Width / 2, _canvas.Height / 2)
        _canvas.CurrentCommand.OnMouseMove(Nothing, at)
        Using bmp As New Bitmap(_canvas.Width, _canvas.Height), g = Graphics.FromImage(bmp)
            ' Smoothed, as the canvas paints: Mono draws the entities' hairline pens only so.
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            _canvas.CurrentCommand.DrawPreview(g, _canvas.Viewport)
            ' A new Bitmap starts fully transparent, so any stroke leaves an alpha above 0 at the
            ' point under that world offset.
            Dim drawn = Function(x As Single, y As Single)
                            Dim p = _canvas.Viewport.WorldToScreen(New PointF(at.X + x, at.Y + y))
                            Return bmp.GetPixel(CInt(p.X), CInt(p.Y)).A > 0
                        End Function
            ' Turned 90 degrees, the first line's midpoint (300,0) moves to (0,300) and the second
            ' line's midpoint moves to (-300,600); the unturned spot (300,0) must stay empty.
            Assert.True(drawn(0, 300) AndAlso drawn(-300, 600))
            Assert.False(drawn(300, 0))
        End Using
        _canvas.InjectPoint(New PointF(8000, 8000))

        Dim block = _canvas.Document.Entities.OfType(Of BlockReference)().Single()
        Assert.Equal(New PointF(8000, 8000), block.InsertionPoint)
        Assert.Equal({2, 90}, {block.Definition.Entities.Count, CInt(block.RotationDeg)})
    End Sub

    <Fact>
    Public Sub Print_draws_the_drawing_on_the_page()
        ' tests/run.sh starts a private CUPS server whose queue "minicad" writes each job to MINICAD_PRINT_JOBS.
        Dim jobs = Environment.GetEnvironmentVariable("MINICAD_PRINT_JOBS")
        ' The files already present are listed, so the new job is the single file not in that
        ' list.
        Dim before = Directory.GetFiles(jobs)
        Ui.WhenShown(Of PrintSetupForm)(Sub(f) Ui.Click(f, Loc.T("PrintSetupForm_Btn_Stampa")))
        Handler("OnStampa")

        ' Printing finishes after OnStampa returns, so the test waits for a new job file, passing
        ' 20 as the wait's limit.
        Ui.WaitUntil(Function() Directory.GetFiles(jobs).Length > before.Length, 20)
        Dim page = File.ReadAllText(Directory.GetFiles(jobs).Except(before).Single())

        ' Fitted between the 10 mm margins of the A4 page (595 pt wide): the line runs across the
        ' whole width and the circle is drawn as four curves.
        Dim line = Text.RegularExpressions.Regex.Match(page, "([\d.]+) [\d.]+ m ([\d.]+) [\d.]+ l S")
        Assert.True(line.Success)
        Dim x = Function(i As Integer) Double.Parse(line.Groups(i).Value, Globalization.CultureInfo.InvariantCulture)
        ' 10 mm is about 28.35 pt, so the printable width is 595 - 56.7 ≈ 538.3 pt, inside the
        ' range 536 to 541.
        Assert.InRange(x(2) - x(1), 536, 541)
        ' The circle is expected as four Bézier curves, each written with the operator " c".
        Assert.Equal(4, Text.RegularExpressions.Regex.Matches(page, " c\b").Count)
    End Sub

    <Fact>
    Public Sub About_shows_the_program_and_a_missing_manual_is_reported()
        Dim about = Ui.AnswerMessageBox(DialogResult.OK)
        Handler("OnAbout")
        Assert.Equal(Loc.T("MainForm_Dialog_AboutTitle"), about())

        ' With no manual file present, OnOpenManual shows a box titled with the manual title.
        Dim manual = Ui.AnswerMessageBox(DialogResult.OK)
        Handler("OnOpenManual")
        Assert.Equal(Loc.T("MainForm_Title_Manual"), manual())
    End Sub

    <Fact>
    Public Sub Assign_material_gives_the_selected_entities_the_picked_preset()
        Handler("OnSelectAll")
        Dim preset = MaterialPresets.All.Last()
        Ui.WhenShown(Of MaterialPickerDialog)(
            Sub(d)
                ' Index Length - 1 is the same preset as MaterialPresets.All.Last().
                Ui.Find(Of ListBox)(d).SelectedIndex = MaterialPresets.All.Length - 1
                Ui.Click(d, Loc.T("Common_OK"))
            End Sub)
        Handler("OnAssignMaterial")

        ' Colours are compared as ARGB values, because Color equality also compares names.
        Assert.All(_canvas.Document.Entities, Sub(ent) Assert.Equal(preset.Col.ToArgb(), ent.MaterialColor.ToArgb()))
    End Sub

    <Fact>
    Public Sub Perspective_view_renders_the_area_and_saves_the_image()
        _canvas.Document.AddEntity(New BoxEntity3D(2000, 1500, 500, 1000, 1000, 1000) With {.Layer = "Layout"})
        Dim png = Path.Combine(UserFolder, "prospettiva.png")
        Ui.WhenShown(Of PerspectiveParamsDialog)(Sub(d) Ui.Click(d, Loc.T("PerspectiveParamsDialog_Btn_Genera")))
        ' The result form answers its save dialog and saves the image before it is closed.
        Ui.WhenShown(Of PerspectiveResultForm)(
            Sub(f)
                Ui.AnswerFileDialog(png, Loc.T("PerspectiveResultForm_SaveDlg_Title"))
                Ui.Click(f, Loc.T("PerspectiveResultForm_Btn_SaveImage"))
                f.Close()
            End Sub)
        Handler("OnPerspectiveView")
        ' The two corners enclose the line, the circle and the box.
        _canvas.InjectPoint(New PointF(-500, -500))
        _canvas.InjectPoint(New PointF(4500, 3500))

        Using img = Image.FromFile(png)
            Assert.True(img.Width > 100)
        End Using
    End Sub

    <Fact>
    Public Sub Hover_colour_is_picked_in_the_colour_dialog()
        Dim before = EntityBase.HoverColor
        Ui.WhenShown(Of Form)(
            Sub(d)
                ' A base colour swatch of Mono's colour dialog, clicked as a user would.
                Dim swatch = Ui.Descendants(Of Control)(d).Where(Function(c) c.GetType().Name = "SmallColorControl").Skip(9).First()
                ' OnClick is not public, so it is invoked through reflection.
                swatch.GetType().GetMethod("OnClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(swatch, {EventArgs.Empty})
                Ui.Click(d, "OK")
            End Sub, "Color")
        Handler("OnPickHoverColor")

        Assert.NotEqual(before.ToArgb(), EntityBase.HoverColor.ToArgb())
        ' HoverColor is Shared, so the original colour is restored for the tests that follow.
        EntityBase.HoverColor = before
    End Sub
End Class
