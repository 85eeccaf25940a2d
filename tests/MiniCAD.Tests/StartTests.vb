Imports MiniCAD.Drawing
Imports MiniCAD.Commands
Imports MiniCAD.Forms
Imports MiniCAD.Localization

''' <summary>The startup screen and the main window's own wiring of menus to commands and views.</summary>
Public Class StartTests
    Inherits IsolatedUserFolder

    <Fact>
    Public Sub Startup_screen_offers_new_drawing_and_cancel()
        Dim results As New List(Of StartupForm.StartupResult)
        For Each button In {"StartupForm_Btn_New", "Common_Cancel"}
            Using f As New StartupForm()
                Ui.WhenShown(Of StartupForm)(Sub(s) Ui.Click(s, Loc.T(button)))
                f.ShowDialog()
                results.Add(f.Result)
            End Using
        Next

        Assert.Equal(New StartupForm.StartupResult() {StartupForm.StartupResult.NewDrawing, StartupForm.StartupResult.Cancel}, results.ToArray())
    End Sub

    <Fact>
    Public Sub Main_window_menus_start_views_render_modes_and_draw_commands()
        ' Without an OpenAI key the main window warns once when it is shown.
        Ui.WhenShown(Of NoOpenAiKeyWarningDialog)(Sub(d) d.DialogResult = DialogResult.OK)
        Dim main = MainForm.Instance
        main.Show()
        Try
            Dim canvas = Ui.Find(Of DrawingCanvas)(main)
            Dim menu = main.MainMenuStrip
            Dim item = Function(top As String, entry As String) DirectCast(menu.Items.Cast(Of ToolStripItem)().First(Function(m) m.Text = Loc.T(top)), ToolStripMenuItem).DropDownItems.Cast(Of ToolStripItem)().First(Function(m) m.Text = Loc.T(entry))

            item("MainForm_Menu_View", "MainForm_Menu_IsoSW").PerformClick()
            Assert.True(canvas.Viewport3D.Is3DViewActive)
            Assert.Equal(View3DMode.IsoSW, canvas.Viewport3D.Mode)

            item("MainForm_Menu_View", "MainForm_Menu_RenderHiddenLine").PerformClick()
            Assert.Equal(RenderMode3D.HiddenLine, canvas.Viewport3D.RenderMode)

            item("MainForm_Menu_Draw", "MainForm_Menu_DrawCircle").PerformClick()
            Assert.IsType(Of DrawCircleCommand)(canvas.CurrentCommand)

            ' The wall command first asks which side of the wall the drawn line is.
            Ui.WhenShown(Of WallReferenceDialog)(Sub(d) d.DialogResult = DialogResult.OK)
            item("MainForm_Menu_Draw", "MainForm_Menu_DrawWall").PerformClick()
            Assert.IsType(Of DrawWallCommand)(canvas.CurrentCommand)
        Finally
            main.Dispose()
        End Try
    End Sub
End Class
