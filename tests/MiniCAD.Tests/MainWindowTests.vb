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

    Public Sub New()
        AppSettings.SuppressNoOpenAiKeyWarning = True
        _main = MainForm.Instance
        _main.Show()
        _canvas = Ui.Find(Of DrawingCanvas)(_main)
        _canvas.Document.AddEntity(New LineEntity(New PointF(0, 0), New PointF(4000, 3000)) With {.Layer = "Layout"})
        _canvas.Document.AddEntity(New CircleEntity(New PointF(2000, 1500), 500) With {.Layer = "Layout"})
    End Sub

    Protected Overrides Sub Cleanup()
        LicenseGate.IsDemoMode = False
        _canvas.Document.IsModified = False
        _main.Dispose()
    End Sub

    Private Sub Handler(name As String)
        Ui.CallPrivate(_main, name, _main, EventArgs.Empty)
    End Sub

    Private Function Field(Of T)(name As String) As T
        Return DirectCast(GetType(MainForm).GetField(name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(_main), T)
    End Function

    <Fact>
    Public Sub Zoom_all_in_out_and_window_and_pan_move_the_view()
        Dim vp = _canvas.Viewport
        Handler("OnZoomFit")
        Dim fitted = vp.Scale
        Assert.True(vp.WorldToScreen(New PointF(0, 0)).X >= 0)
        Assert.True(vp.WorldToScreen(New PointF(4000, 3000)).X <= _canvas.Width)
        Handler("OnZoomIn")
        Assert.True(vp.Scale > fitted)
        Handler("OnZoomOut")
        Handler("OnZoomOut")
        Assert.True(vp.Scale < fitted)

        _canvas.ActivateCommand(New ZoomWindowCommand(_canvas))
        _canvas.InjectPoint(New PointF(1500, 1000))
        _canvas.CurrentCommand.OnMouseUp(New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0), New PointF(2500, 2000))
        If TypeOf _canvas.CurrentCommand Is ZoomWindowCommand Then _canvas.InjectPoint(New PointF(2500, 2000))
        Dim centre = vp.WorldToScreen(New PointF(2000, 1500))
        Assert.InRange(centre.X, _canvas.Width / 2.0F - 5, _canvas.Width / 2.0F + 5)
        Assert.True(vp.Scale > fitted)

        Dim before = vp.WorldToScreen(New PointF(0, 0))
        _canvas.ActivateCommand(New PanCommand(_canvas))
        Dim pan = _canvas.CurrentCommand
        pan.OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, 100, 100, 0), vp.ScreenToWorld(100, 100))
        pan.OnMouseMove(New MouseEventArgs(MouseButtons.Left, 1, 150, 120, 0), vp.ScreenToWorld(150, 120))
        pan.OnMouseUp(New MouseEventArgs(MouseButtons.Left, 1, 150, 120, 0), vp.ScreenToWorld(150, 120))
        Dim after = vp.WorldToScreen(New PointF(0, 0))
        Assert.Equal(50.0F, after.X - before.X, 1)
        Assert.Equal(20.0F, after.Y - before.Y, 1)
    End Sub

    <Fact>
    Public Sub Grid_snap_and_osnap_toggles_and_the_units_and_scale_combos()
        Dim grid = _canvas.Grid.GridVisible, snap = _canvas.Grid.SnapEnabled, osnap = _canvas.Osnap.OsnapEnabled
        Handler("OnToggleGrid")
        Handler("OnToggleSnap")
        Handler("OnToggleOsnap")
        Assert.Equal({Not grid, Not snap, Not osnap}, {_canvas.Grid.GridVisible, _canvas.Grid.SnapEnabled, _canvas.Osnap.OsnapEnabled})

        Dim units = Field(Of ToolStripComboBox)("_cboUnits")
        units.SelectedIndex = Array.IndexOf(UnitsSystem.AllUnits(), DrawingUnits.Millimeters)
        Assert.Equal(DrawingUnits.Millimeters, _canvas.Document.Units)

        Dim scale = Field(Of ToolStripComboBox)("_cboScale")
        scale.Text = "2.50000"
        Ui.CallPrivate(_main, "CommitMenuScale")
        Assert.Equal(2.5, _canvas.Document.DrawingScale)
        Assert.Equal("2.5", scale.Text)
        scale.Text = "abc"
        Dim refused = Ui.AnswerMessageBox(DialogResult.OK)
        Ui.CallPrivate(_main, "CommitMenuScale")
        Assert.Equal(Loc.T("MainForm_Msg_ScaleDialogTitle"), refused())
        Assert.Equal(2.5, _canvas.Document.DrawingScale)
    End Sub

    <Fact>
    Public Sub Select_all_then_save_as_dxf_and_open_it_again()
        Handler("OnSelectAll")
        Assert.Equal(2, _canvas.SelectedEntities.Count)

        ' Saving needs a verified licence: the test begins behind the gate.
        LicenseGate.IsDemoMode = False
        Dim dxf = Path.Combine(UserFolder, "pianta.dxf")
        Ui.AnswerFileDialog(dxf, Loc.T("MainForm_Dialog_SaveDxfTitle"))
        Handler("OnSaveDxf")
        Assert.True(File.Exists(dxf))

        _canvas.Document.IsModified = False
        Ui.AnswerFileDialog(dxf, Loc.T("MainForm_Dialog_OpenFileTitle"))
        Handler("OnOpen")
        Assert.Equal(dxf, _canvas.Document.FileName)
        Assert.Equal(500.0, _canvas.Document.Entities.OfType(Of CircleEntity)().Single().Radius, 3)
        Assert.Single(_canvas.Document.Entities.OfType(Of LineEntity)())
    End Sub
End Class
