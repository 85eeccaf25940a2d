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
        ' Each button is pressed on its own fresh form, which the Using block disposes.
        For Each button In {"StartupForm_Btn_New", "Common_Cancel"}
            Using f As New StartupForm()
                ' The handler is armed before ShowDialog, because ShowDialog blocks until a timer
                ' tick inside its modal loop presses the button.
                Ui.WhenShown(Of StartupForm)(Sub(s) Ui.Click(s, Loc.T(button)))
                f.ShowDialog()
                ' Result is read after the form has closed but before it is disposed.
                results.Add(f.Result)
            End Using
        Next

        Assert.Equal(New StartupForm.StartupResult() {StartupForm.StartupResult.NewDrawing, StartupForm.StartupResult.Cancel}, results.ToArray())
    End Sub

    <Fact>
    Public Sub Main_window_menus_start_views_render_modes_and_draw_commands()
        ' Without an OpenAI key the main window warns once when it is shown.
        Ui.WhenShown(Of NoOpenAiKeyWarningDialog)(Sub(d) d.DialogResult = DialogResult.OK)
        ' The form is shown modelessly and disposed in Finally, so a failing assert still closes
        ' it.
        Dim main = MainForm.Instance
        main.Show()
        Try
            Dim canvas = Ui.Find(Of DrawingCanvas)(main)
            Dim menu = main.MainMenuStrip
            ' Finds the top menu and then its entry by their localized captions. First throws when
            ' either caption is absent, which fails the test.
            Dim item = Function(top As String, entry As String) DirectCast(menu.Items.Cast(Of ToolStripItem)().First(Function(m) m.Text = Loc.T(top)), ToolStripMenuItem).DropDownItems.Cast(Of ToolStripItem)().First(Function(m) m.Text = Loc.T(entry))

            ' Choosing an isometric view switches the canvas into its 3D viewport.
            item("MainForm_Menu_View", "MainForm_Menu_IsoSW").PerformClick()
            Assert.True(canvas.Viewport3D.Is3DViewActive)
            Assert.Equal(View3DMode.IsoSW, canvas.Viewport3D.Mode)

            ' The render mode is set after the view is already in 3D.
            item("MainForm_Menu_View", "MainForm_Menu_RenderHiddenLine").PerformClick()
            Assert.Equal(RenderMode3D.HiddenLine, canvas.Viewport3D.RenderMode)

            ' A draw menu entry starts its command as the canvas's current command.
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

    <Fact>
    Public Sub A_standalone_offers_licence_starts_the_offers_manager_in_place_of_the_main_window()
        Dim managerShown = False
        ' The demo passes the gate; behind it, the test sets the verified licence a standalone customer has.
        Ui.WhenShown(Of LicenseActivationForm)(Sub(f) Ui.Click(f, Loc.T("LicenseActivationForm_Btn_Demo")))
        ' The inner handlers are armed only once the splash appears, so they catch only windows
        ' shown after that point. The licence is set at that moment, behind the activation form.
        Ui.WhenShown(Of SplashForm)(Sub(f)
                                        MiniCAD.Licensing.LicenseGate.IsDemoMode = False
                                        MiniCAD.Licensing.LicenseGate.CurrentLicense = New MiniCADLicensing.LicensePayload With {.ModuloASofferteStandalone = True}
                                        ' The settings dialog that opens on the way is closed
                                        ' unchanged.
                                        Ui.WhenShown(Of ApplicationSettingsDialog)(Sub(d) d.Close())
                                        Ui.WhenShown(Of OfferteManagerForm)(Sub(m)
                                                                                managerShown = True
                                                                                m.Close()
                                                                            End Sub)
                                    End Sub)
        Try
            ' The program's own startup (its My.MyApplication), not the test assembly's.
            Dim appType = GetType(MainForm).Assembly.GetType("My.MyApplication")
            Dim app = Activator.CreateInstance(appType, nonPublic:=True)
            Dim go = CBool(appType.GetMethod("OnInitialize", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(app, {New ObjectModel.ReadOnlyCollection(Of String)(New List(Of String))}))

            Assert.True(managerShown)
            ' OnInitialize returning False stops the application before it runs its main form, so
            ' the offers manager stood in for it.
            Assert.False(go)
        Finally
            ' The licence is reset so later tests do not start with this one.
            MiniCAD.Licensing.LicenseGate.CurrentLicense = Nothing
        End Try
    End Sub
End Class
