' Builds the application's main window: one shared MainForm instance that creates its canvas,
' panels, menu, toolbar and status bar in a fixed order during construction, then loads settings
' and starts the notice and update checks. A file path can be queued in PendingOpenFilePath;
' OnShown loads it once, resets the view and realigns the units and scale combos with the current
' document. Each menu entry is bound either to a handler or to a lambda that starts a command on
' the shared canvas. The right-aligned units and scale combos send user changes back through their
' own handlers.
Imports System.IO
Imports MiniCAD.Commands
Imports MiniCAD.Drawing
Imports MiniCAD.Updates
Imports MiniCAD.Licensing
Imports MiniCAD.Localization

Namespace MiniCAD.Forms
    Partial Public Class MainForm
        Inherits Form

        Private Shared _instance As MainForm
        ''' <summary>
        ''' Creates the form on first access. It creates a new one again if the previous instance
        ''' has been disposed, for example after its window was closed, so callers always get a
        ''' usable form. A recreated form starts from a fresh state.
        ''' </summary>
        Public Shared ReadOnly Property Instance As MainForm
            Get
                If _instance Is Nothing OrElse _instance.IsDisposed Then
                    _instance = New MainForm
                End If
                Return _instance
            End Get
        End Property

        ''' <summary>
        ''' Read only by OnShown. It must be set before the form is first shown for the file to be
        ''' opened at startup, and OnShown clears it once it is used.
        ''' </summary>
        Public Shared PendingOpenFilePath As String = Nothing

        ' Scale standard proposte nel combo Scala.
        Private Shared ReadOnly StandardScales() As Double = {1, 2, 5, 10, 20, 25, 50, 75, 100, 200, 500}

        ' Colori di intestazioni e flyout
        Private Shared ReadOnly HeaderBackColor As Color = Color.FromArgb(201, 201, 246)
        Private Shared ReadOnly HeaderForeColor As Color = Color.FromArgb(30, 30, 65)
        Private Shared ReadOnly HeaderOuterBorderColor As Color = Color.FromArgb(245, 245, 255)
        Private Shared ReadOnly HeaderInnerBorderColor As Color = Color.FromArgb(70, 70, 130)
        Private Shared ReadOnly FlyoutButtonColor As Color = Color.FromArgb(87, 141, 199)
        Private Shared ReadOnly FlyoutOuterBorderColor As Color = Color.FromArgb(220, 235, 250)
        Private Shared ReadOnly FlyoutInnerBorderColor As Color = Color.FromArgb(20, 55, 95)

        ' ── Controls ──────────────────────────────────────
        Private _canvas As DrawingCanvas
        Private _menuStrip As MenuStrip
        Private _toolStrip As ToolStrip
        Private _rightPanel As Panel
        Private _statusBar As StatusStrip

        ' Status bar
        Private _lblCoords As ToolStripStatusLabel
        Private _lblPrompt As ToolStripStatusLabel
        Private _lblSnap As ToolStripStatusLabel
        Private _lblZoom As ToolStripStatusLabel
        Private _lblSelection As ToolStripStatusLabel
        Private _txtCoordEntry As ToolStripTextBox
        Private _btnSnapToggle As ToolStripButton
        Private _btnGridToggle As ToolStripButton
        Private _colorBtn As ToolStripButton
        Private _lblLicense As Label

        ' Menu File
        Private _mnuSave As ToolStripMenuItem
        Private _mnuSaveAs As ToolStripMenuItem
        Private _mnuSaveDxf As ToolStripMenuItem

        ' Toolbar sopra il canvas
        Private _btnSalvaToolbar As ToolStripButton

        ' Menu Offerte
        Private _mnuOfferte As ToolStripMenuItem
        Private _mnuEditOfferta As ToolStripMenuItem
        Private _mnuPrintOfferta As ToolStripMenuItem
        Private _mnuReportDesigner As ToolStripMenuItem

        ' Separatori nel menu Offerte
        Private _sepBeforePrintOfferta As ToolStripSeparator
        Private _sepBeforeReportDesigner As ToolStripSeparator

        ' Combo top-menu: Unità / Scala
        Private _cboUnits As ToolStripComboBox
        Private _cboScale As ToolStripComboBox
        ''' <summary>
        ''' Follows the order of UnitsSystem.AllUnits() and matches the items of _cboUnits one to
        ''' one, so a combo index maps straight back to a DrawingUnits value.
        ''' </summary>
        Private _menuUnitsList() As DrawingUnits

        ' OSNAP toggles
        Private _osnapButtons As New Dictionary(Of OsnapType, ToolStripButton)

        ' Color indicator
        Private _currentColorLabel As Label

        ' Left panel: gruppi di comandi organizzati in categorie
        Private _leftPanel As Panel
        ''' <summary>
        ''' The separator panels between the groups are kept in a separate list next to this one.
        ''' </summary>
        Private _panelGroups As New List(Of PanelGroup)
        ' Separatori verticali tra i gruppi
        Private _groupSeparators As New List(Of Panel)

        Private _nudGridSpacing As NumericUpDown
        Private _btnSeleziona As Button      ' bottone "Seleziona"

        ' Impostazioni di sessione
        Private _settings As UserSettings

        ' ── AI photo-realistic ───────────────────────────────────────
        ''' <summary>Bottone "foto-realistico (AI)".</summary>
        Private _btnAIPhotoReal As Button
        Private _ttAIPhotoReal As ToolTip

        ' ── AI rendering ──
        Private _btnAIRendering As Button
        Private _ttAIRendering As ToolTip

#Region " Constants "
        Private Const SquareBtnSize As Integer = 60
#End Region

#Region " Constructor "
        ''' <summary>
        ''' The setup order matters. The canvas exists before the panels and menu are built,
        ''' _statusBar exists before it is brought to front, and the right panel is built before it
        ''' is positioned. Canvas events are wired only after every control exists, and the
        ''' background services start only once the form is complete.
        ''' </summary>
        Public Sub New()
            InitializeForm()
            SetupCanvas()
            SetupLeftPanel()
            SetupMenu()
            SetupToolStrip()
            SetupRightPanel()
            SetupStatusBar()
            ' Calls the positioning handler directly, with the form as sender, so the right panel
            ' gets its starting place before any resize event fires.
            PositionRightPanel(Me, EventArgs.Empty)
            ' Moves the status bar to the top of the z-order after all other controls were added.
            ' WinForms also uses that order for overlap and docking.
            _statusBar.BringToFront()
            ' Passing True also invalidates all child controls, so the whole window repaints after
            ' setup.
            Me.Invalidate(True)
            WireCanvasEvents()
            EnsureDefaultLayersInDocument()
            ' Settings are loaded before window placement is applied. Together with the Manual
            ' StartPosition set in InitializeForm, this means a location set by code is not
            ' overridden by Windows.
            LoadUserSettings()
            ApplyWindowPlacement()
            ' Both services receive the finished form. The notice manager also gets the current
            ' license from LicenseGate.
            AvvisiManager.Start(LicenseGate.CurrentLicense, Me)
            UpdateChecker.Start(Me)
        End Sub

        Protected Overrides Sub OnShown(e As EventArgs)
            MyBase.OnShown(e)
            ' The view is reset first for the empty drawing, so it is sensible even when no file
            ' is pending.
            _canvas.ResetView()
            ' If the path is empty or the file no longer exists, the request is ignored silently
            ' and the form stays on a new drawing.
            If Not String.IsNullOrEmpty(PendingOpenFilePath) AndAlso File.Exists(PendingOpenFilePath) Then
                Dim path As String = PendingOpenFilePath
                ' The shared field is cleared before loading, so the request is used up only once,
                ' even if loading throws.
                PendingOpenFilePath = Nothing
                LoadFileIntoDocument(path)
                ' The view is reset again after loading, so it is based on the loaded document
                ' rather than the empty one.
                _canvas.ResetView()
            End If
            ' Mantieni sincronizzati _cboScale e _cboUnits con il doc corrente
            SyncUnitsScaleCombos()
        End Sub

        Private Sub InitializeForm()
            Me.Text = "MiniCAD - " & Loc.T("MainForm_Title_NewDrawing")
            Me.Size = New Size(1280, 800)
            Me.MinimumSize = New Size(800, 600)
            ' Lets the form see key presses before the focused control does, which form-level
            ' shortcuts rely on.
            Me.KeyPreview = True
            ' Manual start position keeps Windows from moving the window over a location that is
            ' set later by ApplyWindowPlacement.
            Me.StartPosition = FormStartPosition.Manual
        End Sub
#End Region

#Region " Canvas Setup "
        Private Sub SetupCanvas()
            ' Fill docking makes the canvas take whatever space the docked menu, toolbars, panels
            ' and status bar leave free.
            _canvas = New DrawingCanvas With {
                .Dock = DockStyle.Fill
            }
        End Sub
#End Region

#Region " Menu Setup "
        Private Sub SetupMenu()
            _menuStrip = New MenuStrip With {
                .BackColor = Color.FromArgb(230, 230, 230)
            }

            ' --- File ---
            Dim mnuFile As New ToolStripMenuItem(Loc.T("MainForm_Menu_File"))
            ' Each entry is built by MakeMenuItem from text, shortcut and click handler. Nothing
            ' is passed where an entry has no shortcut.
            mnuFile.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_New"), Keys.Control Or Keys.N, AddressOf OnNew))
            mnuFile.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_Open"), Keys.Control Or Keys.O, AddressOf OnOpen))
            mnuFile.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_ImportAsBlock"), Nothing, AddressOf OnImportDwgAsBlock))
            ' The save entries are kept in fields, unlike most items, so they stay reachable after
            ' setup.
            _mnuSave = MakeMenuItem(Loc.T("MainForm_Menu_SaveProject"), Keys.Control Or Keys.S, AddressOf OnSave)
            mnuFile.DropDownItems.Add(_mnuSave)
            _mnuSaveAs = MakeMenuItem(Loc.T("MainForm_Menu_SaveAs"), Keys.Control Or Keys.Shift Or Keys.S, AddressOf OnSaveAs)
            mnuFile.DropDownItems.Add(_mnuSaveAs)
            _mnuSaveDxf = MakeMenuItem(Loc.T("MainForm_Menu_SaveDxf"), Nothing, AddressOf OnSaveDxf)
            mnuFile.DropDownItems.Add(_mnuSaveDxf)
            mnuFile.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_Export"), Keys.Control Or Keys.E, AddressOf OnExport))
            mnuFile.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_ExportAreaImage"), Nothing, AddressOf OnExportAreaImage))
            mnuFile.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_Print"), Keys.Control Or Keys.P, AddressOf OnStampa))
            mnuFile.DropDownItems.Add(New ToolStripSeparator())
            mnuFile.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_AppSettings"), Nothing, AddressOf OnAppSettings))
            mnuFile.DropDownItems.Add(New ToolStripSeparator())
            mnuFile.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_Exit"), Nothing, AddressOf OnExit))

            ' --- Edit ---
            Dim mnuEdit As New ToolStripMenuItem(Loc.T("MainForm_Menu_Edit"))
            mnuEdit.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_Undo"), Keys.Control Or Keys.Z, AddressOf OnUndo))
            mnuEdit.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_Redo"), Keys.Control Or Keys.Y, AddressOf OnRedo))
            mnuEdit.DropDownItems.Add(New ToolStripSeparator())
            mnuEdit.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_CopySelection"), Keys.Control Or Keys.C, AddressOf OnCopy))
            mnuEdit.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_PasteFromAutoCAD"), Keys.Control Or Keys.V, AddressOf OnPaste))
            mnuEdit.DropDownItems.Add(New ToolStripSeparator())
            mnuEdit.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_EraseSelection"), Nothing, AddressOf OnErase))
            mnuEdit.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_SelectAll"), Keys.Control Or Keys.A, AddressOf OnSelectAll))
            mnuEdit.DropDownItems.Add(New ToolStripSeparator())
            mnuEdit.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_LayerManager"), Nothing, AddressOf OnManageLayers))
            mnuEdit.DropDownItems.Add(New ToolStripSeparator())
            mnuEdit.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_HoverColor"), Nothing, AddressOf OnPickHoverColor))
            mnuEdit.DropDownItems.Add(New ToolStripSeparator())
            mnuEdit.DropDownItems.Add(MakeGridSpacingMenuHost())

            ' --- View ---
            Dim mnuView As New ToolStripMenuItem(Loc.T("MainForm_Menu_View"))
            ' Zoom All uses Ctrl+Shift+E, and Export uses Ctrl+E. Only Shift tells the two
            ' shortcuts apart.
            mnuView.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_ZoomAll"), Keys.Control Or Keys.Shift Or Keys.E, AddressOf OnZoomFit))
            mnuView.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_ZoomIn"), Keys.Control Or Keys.Oemplus, AddressOf OnZoomIn))
            mnuView.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_ZoomOut"), Keys.Control Or Keys.OemMinus, AddressOf OnZoomOut))
            mnuView.DropDownItems.Add(New ToolStripSeparator())
            ' F7, F9 and F3 toggle grid, snap and object snap. These are function keys, not Ctrl
            ' combinations.
            mnuView.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_GridToggle"), Keys.F7, AddressOf OnToggleGrid))
            mnuView.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_SnapToggle"), Keys.F9, AddressOf OnToggleSnap))
            mnuView.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_OsnapToggle"), Keys.F3, AddressOf OnToggleOsnap))
            mnuView.DropDownItems.Add(New ToolStripSeparator())
            ' The lambda reads _canvas at click time, not when the menu is built. It hands
            ' StartCommand a single new orbit command for each click.
            mnuView.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_FreeOrbit3D"), Nothing, Sub(s, ev) StartCommand(New OrbitCommand(_canvas))))
            mnuView.DropDownItems.Add(New ToolStripSeparator())
            ' All view-direction entries share OnSet3DMode and differ only in the View3DMode value
            ' they pass.
            mnuView.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_IsoNE"), Nothing, Sub(s, ev) OnSet3DMode(View3DMode.Isometric)))
            mnuView.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_IsoNW"), Nothing, Sub(s, ev) OnSet3DMode(View3DMode.IsoNW)))
            mnuView.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_IsoSW"), Nothing, Sub(s, ev) OnSet3DMode(View3DMode.IsoSW)))
            mnuView.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_IsoSE"), Nothing, Sub(s, ev) OnSet3DMode(View3DMode.IsoSE)))
            mnuView.DropDownItems.Add(New ToolStripSeparator())
            mnuView.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_ViewTop"), Nothing, Sub(s, ev) OnSet3DMode(View3DMode.Top)))
            mnuView.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_ViewBottom"), Nothing, Sub(s, ev) OnSet3DMode(View3DMode.Bottom)))
            mnuView.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_ViewFront"), Nothing, Sub(s, ev) OnSet3DMode(View3DMode.Front)))
            mnuView.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_ViewBack"), Nothing, Sub(s, ev) OnSet3DMode(View3DMode.Back)))
            mnuView.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_ViewSideRight"), Nothing, Sub(s, ev) OnSet3DMode(View3DMode.Side)))
            mnuView.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_ViewSideLeft"), Nothing, Sub(s, ev) OnSet3DMode(View3DMode.Left)))
            mnuView.DropDownItems.Add(New ToolStripSeparator())
            ' The three render entries share OnSetRenderMode in the same way, each with its own
            ' RenderMode3D value.
            mnuView.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_RenderWireframe"), Nothing, Sub(s, ev) OnSetRenderMode(RenderMode3D.Wireframe)))
            mnuView.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_RenderHiddenLine"), Nothing, Sub(s, ev) OnSetRenderMode(RenderMode3D.HiddenLine)))
            mnuView.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_RenderRendered"), Nothing, Sub(s, ev) OnSetRenderMode(RenderMode3D.Rendered)))
            mnuView.DropDownItems.Add(New ToolStripSeparator())
            ' The lambda forwards the click's sender and arguments unchanged to OnAssignMaterial.
            mnuView.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_AssignMaterial"), Nothing, Sub(s, ev) OnAssignMaterial(s, ev)))

            ' --- Draw ---
            Dim mnuDraw As New ToolStripMenuItem(Loc.T("MainForm_Menu_Draw"))
            ' StartRepeatable receives a factory function, not a command instance, so it can
            ' create the command itself as many times as it needs. Each factory reads the current
            ' _canvas when it runs.
            mnuDraw.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_DrawLine"), Nothing, Sub(s, ev) StartRepeatable(Function() New DrawLineCommand(_canvas))))
            mnuDraw.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_DrawCircle"), Nothing, Sub(s, ev) StartRepeatable(Function() New DrawCircleCommand(_canvas))))
            mnuDraw.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_DrawArc"), Nothing, Sub(s, ev) StartRepeatable(Function() New DrawArcCommand(_canvas))))
            mnuDraw.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_DrawPolyline"), Nothing, Sub(s, ev) StartRepeatable(Function() New DrawPolylineCommand(_canvas))))
            mnuDraw.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_DrawRectangle"), Nothing, Sub(s, ev) StartRepeatable(Function() New DrawRectangleCommand(_canvas))))
            mnuDraw.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_DrawPolygon"), Nothing, Sub(s, ev) StartRepeatable(Function() New DrawPolygonCommand(_canvas))))
            mnuDraw.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_DrawText"), Nothing, Sub(s, ev) StartRepeatable(Function() New DrawTextCommand(_canvas))))
            mnuDraw.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_DrawDimension"), Nothing, Sub(s, ev) StartRepeatable(Function() New DrawDimensionCommand(_canvas))))
            mnuDraw.DropDownItems.Add(New ToolStripSeparator())
            ' The wall entry goes through MakeWallCommand instead of a constructor, but is started
            ' the same way as the other drawing tools.
            mnuDraw.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_DrawWall"), Nothing, Sub(s, ev) StartRepeatable(Function() MakeWallCommand())))

            ' --- Commands ---
            Dim mnuCommands As New ToolStripMenuItem(Loc.T("MainForm_Menu_Commands"))
            mnuCommands.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_Select"), Nothing, AddressOf OnActivateSelect))
            ' This entry and the Erase Selection entry in the Edit menu both run OnErase. Only the
            ' Edit entry has no duplicate shortcut, since neither has one.
            mnuCommands.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_Erase"), Nothing, AddressOf OnErase))
            mnuCommands.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_Move"), Nothing, AddressOf OnMoveSelected))
            mnuCommands.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_Copy"), Nothing, AddressOf OnCopySelected))
            mnuCommands.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_Rotate"), Nothing, AddressOf OnRotateSelected))
            mnuCommands.DropDownItems.Add(New ToolStripSeparator())
            mnuCommands.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_CreateBlock"), Nothing, AddressOf OnCreateBlock))
            mnuCommands.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_InsertBlock"), Nothing, AddressOf OnInsertBlock))
            mnuCommands.DropDownItems.Add(New ToolStripSeparator())
            mnuCommands.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_Measure"), Nothing, AddressOf OnMeasure))

            ' --- Offerte ---
            _mnuOfferte = New ToolStripMenuItem(Loc.T("MainForm_Menu_Offerte"))
            _mnuEditOfferta = MakeMenuItem(Loc.T("MainForm_Menu_EditOfferta"), Nothing, AddressOf OnEditOfferta)
            _mnuEditOfferta.ToolTipText = Loc.T("MainForm_Menu_EditOffertaTooltip")
            _mnuOfferte.DropDownItems.Add(_mnuEditOfferta)
            _sepBeforePrintOfferta = New ToolStripSeparator()
            _mnuOfferte.DropDownItems.Add(_sepBeforePrintOfferta)
            _mnuPrintOfferta = MakeMenuItem(Loc.T("MainForm_Menu_PrintOfferta"), Nothing, AddressOf OnPrintOfferta)
            _mnuPrintOfferta.ToolTipText = Loc.T("MainForm_Menu_PrintOffertaTooltip")
            _mnuOfferte.DropDownItems.Add(_mnuPrintOfferta)
            _sepBeforeReportDesigner = New ToolStripSeparator()
            _mnuOfferte.DropDownItems.Add(_sepBeforeReportDesigner)
            _mnuReportDesigner = MakeMenuItem(Loc.T("MainForm_Menu_ReportDesigner"), Nothing, AddressOf OnReportDesigner)
            _mnuReportDesigner.ToolTipText = Loc.T("MainForm_Menu_ReportDesignerTooltip")
            _mnuOfferte.DropDownItems.Add(_mnuReportDesigner)

            ' --- Help ---
            Dim mnuHelp As New ToolStripMenuItem(Loc.T("MainForm_Menu_Help"))
            mnuHelp.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_About"), Keys.F1, AddressOf OnAbout))
            mnuHelp.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_Manual"), Nothing, AddressOf OnOpenManual))
            mnuHelp.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_CheckUpdates"), Nothing, AddressOf OnCheckUpdates))
            mnuHelp.DropDownItems.Add(MakeMenuItem(Loc.T("MainForm_Menu_InsertLicense"), Nothing, AddressOf OnInsertLicense))

            ' --- Spacer ---
            ' Voce invisibile e stretta (50px, non cliccabile), prima voce del menu.
            Dim spR As New ToolStripMenuItem("") With {.AutoSize = False, .Width = 50, .Enabled = False}

            ' --- Combo Unità (allineata a destra) ---
            Dim lblUnitsMain As New ToolStripLabel(Loc.T("MainForm_Menu_UnitsLabel")) With {
                .Alignment = ToolStripItemAlignment.Right
            }
            ' The combo items are added in this array's order. This keeps combo index i and
            ' _menuUnitsList(i) referring to the same unit.
            _menuUnitsList = UnitsSystem.AllUnits()
            _cboUnits = New ToolStripComboBox With {
                .Alignment = ToolStripItemAlignment.Right,
                .DropDownStyle = ComboBoxStyle.DropDownList,
                .AutoSize = False,
                .Width = 140
            }
            ' Each item shows the name from UnitsSystem.UnitName for its unit.
            For Each dus In _menuUnitsList
                _cboUnits.Items.Add(UnitsSystem.UnitName(dus))
            Next
            ' Array.IndexOf returns -1 when Centimeters is not in the list. For example, if
            ' Centimeters is at position 2, index 2 is selected; if it is missing, index 0 is
            ' selected.
            Dim idxCm2 As Integer = Array.IndexOf(_menuUnitsList, DrawingUnits.Centimeters)
            _cboUnits.SelectedIndex = If(idxCm2 >= 0, idxCm2, 0)
            ' The handler is attached only after the initial selection is made, so choosing the
            ' default does not fire OnMenuUnitsChanged.
            AddHandler _cboUnits.SelectedIndexChanged, AddressOf OnMenuUnitsChanged

            Dim lblScaleMain As New ToolStripLabel(Loc.T("MainForm_Menu_ScaleLabel")) With {
                .Alignment = ToolStripItemAlignment.Right
            }
            ' DropDown style, unlike the units combo's DropDownList, lets the user type a scale
            ' that is not in the list.
            _cboScale = New ToolStripComboBox With {
                .Alignment = ToolStripItemAlignment.Right,
                .DropDownStyle = ComboBoxStyle.DropDown,
                .AutoSize = False,
                .Width = 70
            }
            ' Every value in StandardScales is shown as text produced by FormatScale.
            For Each scaleValue In StandardScales
                _cboScale.Items.Add(FormatScale(scaleValue))
            Next
            ' The box starts showing the formatted value for scale 1 until SyncUnitsScaleCombos
            ' runs in OnShown.
            _cboScale.Text = FormatScale(1)
            ' Typed text is committed only when focus leaves the box or through the key handler,
            ' not on every keystroke.
            AddHandler _cboScale.Leave, AddressOf OnMenuScaleCommit
            AddHandler _cboScale.KeyDown, AddressOf OnMenuScaleKeyDown

            ' Right-aligned items are placed from the right edge in the order they appear in the
            ' collection. Scale combo, scale label, units combo and units label therefore read
            ' left to right as units label, units combo, scale label, scale combo. The disabled
            ' 50-pixel spR entry comes first and pushes the menus to the right.
            _menuStrip.Items.AddRange(New ToolStripItem() {spR, mnuFile, mnuEdit, mnuView, mnuDraw, mnuCommands, _mnuOfferte, mnuHelp, _cboScale, lblScaleMain, _cboUnits, lblUnitsMain})
            Me.Controls.Add(_menuStrip)
            ' Registers this strip as the form's main menu, which WinForms uses for keyboard menu
            ' activation and MDI menu merging.
            Me.MainMenuStrip = _menuStrip
        End Sub

#End Region

    End Class
End Namespace
