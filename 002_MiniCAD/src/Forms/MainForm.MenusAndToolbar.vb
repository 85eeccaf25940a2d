' Builds and drives the main window's toolbar and several menu-side controls: the units and scale
' combos, the grid-spacing host, the license label and the license- and module-based visibility
' rules. SetupToolStrip creates the styled buttons through MakeEntityToolBtn, MakeToggleStyledBtn
' and MakeColorSwatchBitmap, and stores some of them in fields. RefreshLicenseLabel,
' ApplyDemoModeRestrictions and ApplyModuleRestrictions read LicenseGate and update those fields
' and the menu items, so the menus must exist before SetupToolStrip runs. OnInsertLicense updates
' LicenseGate and then calls the same three methods, so the UI follows the new license. Edits to
' units or scale write to _canvas.Document and set IsModified.
Imports MiniCAD.Drawing
Imports MiniCAD.Commands
Imports System.Drawing.Drawing2D
Imports MiniCAD.Licensing
Imports MiniCADLicensing

Namespace MiniCAD.Forms
Partial Public Class MainForm
    Inherits Form

    ' -----------------------------------------------------------------------
    ' Logica menu Unita
    ' -----------------------------------------------------------------------
    Private Sub OnMenuUnitsChanged(sender As Object, e As EventArgs)
        ' SelectedIndex is -1 when nothing is selected, for example after the combo is cleared,
        ' and indexing _menuUnitsList with it would fail.
        If _cboUnits.SelectedIndex < 0 Then Return
        ' _menuUnitsList must stay parallel to the combo's items, because the selected position is
        ' used directly as the index of the unit.
        Dim newUnits As DrawingUnits = _menuUnitsList(_cboUnits.SelectedIndex)
        ' Re-selecting the current unit returns early, so the document is not marked modified and
        ' the prompt is left unchanged.
        If newUnits = _canvas.Document.Units Then Return
        _canvas.Document.Units = newUnits
        _canvas.Document.IsModified = True
        ' The scene is redrawn after the unit changes, so anything shown in document units is
        ' refreshed.
        _canvas.InvalidateScene()
        _lblPrompt.Text = MiniCAD.Localization.Loc.T("MainForm_Status_UnitsChanged", UnitsSystem.UnitName(newUnits))
    End Sub

    Private Sub OnMenuScaleKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            ' Enter commits the typed value at once instead of waiting for OnMenuScaleCommit.
            CommitMenuScale()
            ' SuppressKeyPress also stops the KeyPress event, so the Enter key is not passed on to
            ' the combo.
            e.SuppressKeyPress = True
        End If
    End Sub

    Private Sub OnMenuScaleCommit(sender As Object, e As EventArgs)
        ' Both this handler and the Enter key call CommitMenuScale, so a value can be committed
        ' twice. The second call finds the scale unchanged and only rewrites the text.
        CommitMenuScale()
    End Sub

    Private Sub CommitMenuScale()
        Dim v As Double
        ' Parsing uses the invariant culture with NumberStyles.Float, so the decimal separator is
        ' always a dot. Float does not allow thousands separators, so "1,5" fails to parse and the
        ' scale reverts. Zero, negative values and NaN fail the v > 0 test and are rejected the
        ' same way.
        If Double.TryParse(_cboScale.Text.Trim(), System.Globalization.NumberStyles.Float,
                           System.Globalization.CultureInfo.InvariantCulture, v) AndAlso v > 0 Then
            ' Only a real change updates DrawingScale and sets IsModified. Retyping the same value
            ' leaves the modified flag alone.
            If v <> _canvas.Document.DrawingScale Then
                _canvas.Document.DrawingScale = v
                _canvas.Document.IsModified = True
                _lblPrompt.Text = MiniCAD.Localization.Loc.T("MainForm_Status_ScaleChanged", FormatScale(v))
            End If
            ' The text is normalized even when the value did not change. For example, "2.50"
            ' becomes "2.5".
            _cboScale.Text = FormatScale(v)
        Else
            MessageBox.Show(MiniCAD.Localization.Loc.T("MainForm_Msg_InvalidScale"),
                            MiniCAD.Localization.Loc.T("MainForm_Msg_ScaleDialogTitle"),
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' After the warning, the combo shows the document's current scale again, so an invalid
            ' entry never stays on screen.
            _cboScale.Text = FormatScale(_canvas.Document.DrawingScale)
        End If
    End Sub

    Private Shared Function FormatScale(n As Double) As String
        ' "0.####" keeps at most four decimals and drops trailing zeros. For example, 2 gives "2",
        ' 1.5 gives "1.5" and 0.123456 gives "0.1235".
        Return n.ToString("0.####", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Sub SyncUnitsScaleCombos()
        ' The handler is detached so that selecting the document's unit from code does not count
        ' as a user edit. OnMenuUnitsChanged would otherwise run and could mark the document
        ' modified.
        RemoveHandler _cboUnits.SelectedIndexChanged, AddressOf OnMenuUnitsChanged
        Dim uIdx As Integer = Array.IndexOf(_menuUnitsList, _canvas.Document.Units)
        ' If the document's unit is not in _menuUnitsList, the first entry is selected. Because
        ' the handler is detached, the document keeps its own unit.
        _cboUnits.SelectedIndex = If(uIdx >= 0, uIdx, 0)
        AddHandler _cboUnits.SelectedIndexChanged, AddressOf OnMenuUnitsChanged
        ' The scale text is written from the document. CommitMenuScale never runs here, so no
        ' validation dialog can appear.
        _cboScale.Text = FormatScale(_canvas.Document.DrawingScale)
    End Sub

    ' -----------------------------------------------------------------------
    ' Label licenza nella toolbar
    ' -----------------------------------------------------------------------
    Private Sub RefreshLicenseLabel()
        ' Demo mode comes first: even if a license object is present, the label only shows the
        ' days left in the demo.
        If LicenseGate.IsDemoMode Then
            _lblLicense.Text = MiniCAD.Localization.Loc.T("MainForm_Toolbar_DemoStatus", DemoManager.DaysRemaining())
            Return
        End If
        Dim lic = LicenseGate.CurrentLicense
        If lic Is Nothing Then
            ' With neither a demo nor a license, the label is left empty.
            _lblLicense.Text = ""
            Return
        End If
        ' Company and expiry are joined with vbCrLf onto two lines of the 50-pixel label. In a
        ' custom format string, "/" is replaced by the current culture's date separator.
        _lblLicense.Text = MiniCAD.Localization.Loc.T("MainForm_Toolbar_LicenseCompany", lic.RagioneSociale) & vbCrLf &
                           MiniCAD.Localization.Loc.T("MainForm_Toolbar_LicenseExpiry", lic.DataFineLicenza.ToString("dd/MM/yyyy"))
    End Sub

    Private Sub ApplyDemoModeRestrictions()
        ' Demo mode turns off all three menu save entries and the toolbar save button. Every one
        ' of these fields must already exist, which is why SetupToolStrip calls this only after
        ' creating _btnSalvaToolbar.
        Dim notDemoMode As Boolean = Not LicenseGate.IsDemoMode
        _mnuSave.Enabled = notDemoMode
        _mnuSaveAs.Enabled = notDemoMode
        _mnuSaveDxf.Enabled = notDemoMode
        _btnSalvaToolbar.Enabled = notDemoMode
    End Sub

    ''' <summary>
    ''' Rende visibili/invisibili le voci di menu e i pannelli in base ai flag di modulo
    ''' presenti in <see cref="LicensePayload"/>. Senza licenza corrente mostra tutto.
    ''' </summary>
    Private Sub ApplyModuleRestrictions()
        ' When no license is loaded, all three module flags are treated as enabled, so every item
        ' stays visible.
        Dim lic = LicenseGate.CurrentLicense
        Dim canOfferte As Boolean = lic Is Nothing OrElse lic.ModuloOfferteMenu
        Dim canGrafico As Boolean = lic Is Nothing OrElse lic.ModuloGraficoASOfferte
        Dim canStampa  As Boolean = lic Is Nothing OrElse lic.ModuloStampaOfferta

        ' Pannello laterale toolbar
        _leftPanel.Visible = canGrafico

        ' Menu Offerte: visibile se abilitato OPPURE se la stampa offerta è attiva
        ' (quest'ultima richiede il sottomenu come punto di accesso nel menu)
        _mnuOfferte.Visible = canOfferte OrElse canStampa

        ' Voci modifica: solo se il modulo offerte menu è abilitato
        _mnuEditOfferta.Visible = canOfferte

        ' Separatori e Stampa Offerta / Designer: solo se il modulo stampa è abilitato
        _mnuPrintOfferta.Visible = canStampa
        ' The report designer shares the print-module flag with offer printing, so the two always
        ' appear or disappear together.
        _mnuReportDesigner.Visible = canStampa
        ' This is equivalent to canOfferte AndAlso canStampa. The separator before print only
        ' appears when the edit entries are above it as well.
        _sepBeforePrintOfferta.Visible = If(Not canOfferte, False, canStampa)
        ' Unlike the previous separator, this one depends only on the print module.
        _sepBeforeReportDesigner.Visible = canStampa
    End Sub

    Private Sub OnInsertLicense(sender As Object, e As EventArgs)
        ' Apre il form di attivazione sopra la finestra principale.
        Using activationForm As New LicenseActivationForm(False)
            ' Cancel or any other non-OK result leaves the current license and UI unchanged. The
            ' Using block still disposes the form.
            If activationForm.ShowDialog(CType(Me, IWin32Window)) <> DialogResult.OK Then Return
            ' Starting the demo from this dialog returns without touching LicenseGate or the
            ' toolbar here.
            If activationForm.StartedDemo Then Return

            ' Riallinea la sessione: rilascio del seat vecchio, acquisizione del seat nuovo.
            LicenseSessionManager.ReleaseSeat()
            ' The old seat is released before the new one is requested. If acquisition fails, the
            ' method returns before LicenseGate is changed.
            If Not LicenseSessionManager.TryAcquireSeat(activationForm.ActivatedPayload) Then Return

            ' The gate is updated before the three refresh calls, because each of them reads
            ' LicenseGate to decide what to show.
            LicenseGate.CurrentLicense = activationForm.ActivatedPayload
            LicenseGate.IsDemoMode = False
            RefreshLicenseLabel()
            ApplyDemoModeRestrictions()
            ApplyModuleRestrictions()
            MessageBox.Show(Me, MiniCAD.Localization.Loc.T("MainForm_Msg_LicenseActivated"),
                            MiniCAD.Localization.Loc.T("MainForm_Title_LicenseActivated"),
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Using
    End Sub

    Private Function MakeMenuItem(text As String, shortcut As Object, handler As EventHandler) As ToolStripMenuItem
        Dim mi As New ToolStripMenuItem(text)
        ' The shortcut is typed Object so callers can pass Nothing. Any value that is not a Keys
        ' value is ignored and the item gets no shortcut.
        If TypeOf shortcut Is Keys Then
            Try
                ' ShortcutKeys rejects unsupported key combinations by throwing. The exception is
                ' swallowed, so the item is still created, just without a shortcut.
                mi.ShortcutKeys = CType(shortcut, Keys)
            Catch
            End Try
        End If
        AddHandler mi.Click, handler
        Return mi
    End Function

    ''' <summary>
    ''' Crea un ToolStripControlHost con label "Griglia" + NumericUpDown per la spaziatura della griglia.
    ''' </summary>
    Private Function MakeGridSpacingMenuHost() As ToolStripControlHost
        Dim pnl As New Panel() With {.Size = New System.Drawing.Size(170, 26), .BackColor = System.Drawing.Color.White}
        Dim lbl As New Label() With {.Text = MiniCAD.Localization.Loc.T("MainForm_Menu_GridSpacing"), .AutoSize = True, .Location = New System.Drawing.Point(0, 6)}
        ' The control is stored in _nudGridSpacing so other code in the form can reach it. It
        ' allows whole numbers from 1 to 100000 in steps of 10.
        _nudGridSpacing = New NumericUpDown() With {.Width = 70, .Minimum = 1, .Maximum = 100000,
                                                     .DecimalPlaces = 0, .Value = 100,
                                                     .Increment = 10, .Location = New System.Drawing.Point(95, 2)}
        ' The handler is attached after Value is set to 100 in the initializer, so that starting
        ' value is not pushed to _canvas.Grid. Only later changes update the grid.
        AddHandler _nudGridSpacing.ValueChanged, Sub(s, ev)
            ' The decimal value is converted to Double for Grid.Spacing, and the scene is redrawn
            ' so the new grid shows right away.
            _canvas.Grid.Spacing = Convert.ToDouble(_nudGridSpacing.Value)
            _canvas.InvalidateScene()
        End Sub
        pnl.Controls.Add(lbl)
        pnl.Controls.Add(_nudGridSpacing)
        ' The label and the spinner are wrapped in one panel because a ToolStripControlHost hosts
        ' a single control.
        Return New ToolStripControlHost(pnl)
    End Function

    Private Sub SetupToolStrip()
        ' The toolbar sits inside a docked panel instead of docking itself. Its width is synced by
        ' hand in the Resize handler below.
        Dim toolPanel As New Panel() With {
            .Dock = DockStyle.Top,
            .Height = 58,
            .BackColor = Color.FromArgb(50, 50, 60)
        }
        _toolStrip = New ToolStrip() With {
            .ImageScalingSize = New System.Drawing.Size(32, 32),
            .AutoSize = False,
            .Height = 58,
            .GripStyle = ToolStripGripStyle.Hidden,
            .BackColor = Color.FromArgb(50, 50, 60),
            .Dock = DockStyle.None,
            .Location = New System.Drawing.Point(0, 0)
        }

        ' --- PROJECT: verde (40,130,70) ---
        Dim projGreen = Color.FromArgb(40, 130, 70)
        ' Each lambda adapts a form event handler to the parameterless Action that
        ' MakeEntityToolBtn expects, by passing Me and EventArgs.Empty.
        _toolStrip.Items.Add(MakeEntityToolBtn("Nuovo", MiniCAD.Localization.Loc.T("MainForm_Toolbar_NewTooltip"), "Nuovo", Sub() OnNew(Me, EventArgs.Empty), projGreen, MiniCAD.Localization.Loc.T("MainForm_Toolbar_New")))
        _toolStrip.Items.Add(MakeEntityToolBtn("Apri", MiniCAD.Localization.Loc.T("MainForm_Toolbar_OpenTooltip"), "Apri", Sub() OnOpen(Me, EventArgs.Empty), projGreen, MiniCAD.Localization.Loc.T("MainForm_Toolbar_Open")))
        ' The save button is kept in a field so ApplyDemoModeRestrictions can disable it later.
        _btnSalvaToolbar = MakeEntityToolBtn("Salva", MiniCAD.Localization.Loc.T("MainForm_Toolbar_SaveTooltip"), "Salva", Sub() OnSave(Me, EventArgs.Empty), projGreen, MiniCAD.Localization.Loc.T("MainForm_Toolbar_Save"))
        _toolStrip.Items.Add(_btnSalvaToolbar)
        _toolStrip.Items.Add(New ToolStripSeparator)

        ' --- ZOOM: viola (105,25,130) ---
        Dim zoomViolet = Color.FromArgb(105, 25, 130)
        _toolStrip.Items.Add(MakeEntityToolBtn("ZoomFit", MiniCAD.Localization.Loc.T("MainForm_Toolbar_ZoomFitTooltip"), "ZoomFit", Sub() OnZoomFit(Me, EventArgs.Empty), zoomViolet, MiniCAD.Localization.Loc.T("MainForm_Toolbar_ZoomAll")))
        _toolStrip.Items.Add(MakeEntityToolBtn("ZoomIn", MiniCAD.Localization.Loc.T("MainForm_Toolbar_ZoomInTooltip"), "ZoomIn", Sub() OnZoomIn(Me, EventArgs.Empty), zoomViolet, MiniCAD.Localization.Loc.T("MainForm_Toolbar_ZoomIn")))
        _toolStrip.Items.Add(MakeEntityToolBtn("ZoomOut", MiniCAD.Localization.Loc.T("MainForm_Toolbar_ZoomOutTooltip"), "ZoomOut", Sub() OnZoomOut(Me, EventArgs.Empty), zoomViolet, MiniCAD.Localization.Loc.T("MainForm_Toolbar_ZoomOut")))
        _toolStrip.Items.Add(New ToolStripSeparator)

        ' --- Snap / Griglia ---
        ' Usa un colore arancio acceso "quasi marrone": R=224, G=122, B=32.
        ' Giallo: R=240, G=217, B=20.
        Dim toggleOrange = Color.FromArgb(224, 122, 32)  ' arancio acceso ( usato come background quando disattivato )
        Dim toggleGreen  = Color.FromArgb(240, 217, 20)  ' giallo (stato attivo)
        ' Both toggles start checked, so they open with the yellow "on" background.
        _btnSnapToggle = MakeToggleStyledBtn("Snap", MiniCAD.Localization.Loc.T("MainForm_Toolbar_SnapTooltip"), "Snap", toggleOrange, toggleGreen, True, MiniCAD.Localization.Loc.T("MainForm_Toolbar_SnapLabel"))
        ' Because CheckOnClick is set, Checked flips during the click itself, before OnToggleSnap
        ' runs. The CheckedChanged handler from MakeToggleStyledBtn recolors the button.
        AddHandler _btnSnapToggle.Click, AddressOf OnToggleSnap
        _toolStrip.Items.Add(_btnSnapToggle)
        _btnGridToggle = MakeToggleStyledBtn("Griglia", MiniCAD.Localization.Loc.T("MainForm_Toolbar_GridTooltip"), "Griglia", toggleOrange, toggleGreen, True, MiniCAD.Localization.Loc.T("MainForm_Toolbar_GridLabel"))
        AddHandler _btnGridToggle.Click, AddressOf OnToggleGrid
        _toolStrip.Items.Add(_btnGridToggle)
        _toolStrip.Items.Add(New ToolStripSeparator)

        ' --- Layers / Colore ---
        _toolStrip.Items.Add(MakeEntityToolBtn("LayerMgr", MiniCAD.Localization.Loc.T("MainForm_Toolbar_LayerMgrTooltip"), "Layers", Sub() OnManageLayers(Me, EventArgs.Empty), displayText:=MiniCAD.Localization.Loc.T("MainForm_Toolbar_LayerMgrLabel")))
        _toolStrip.Items.Add(New ToolStripSeparator)
        ' The color button is built inline instead of through MakeEntityToolBtn because its image
        ' is a color swatch, not an entity icon. It starts as a white swatch.
        _colorBtn = New ToolStripButton() With {
            .Name = "Colore",
            .ToolTipText = MiniCAD.Localization.Loc.T("MainForm_Toolbar_ColorTooltip"),
            .Text = MiniCAD.Localization.Loc.T("MainForm_Toolbar_ColorLabel"),
            .Image = MakeColorSwatchBitmap(26, Color.White),
            .DisplayStyle = ToolStripItemDisplayStyle.ImageAndText,
            .TextImageRelation = TextImageRelation.ImageBeforeText,
            .TextAlign = ContentAlignment.MiddleCenter,
            .ImageScaling = ToolStripItemImageScaling.None,
            .AutoSize = False,
            .Width = 88,
            .Height = 50,
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Regular),
            .ForeColor = Color.FromArgb(220, 220, 230),
            .BackColor = Color.FromArgb(122, 35, 13),
            .Tag = "StyledBtn"
        }
        AddHandler _colorBtn.Click, AddressOf OnPickColor
        _toolStrip.Items.Add(_colorBtn)
        ' A thin light panel, with padding around it, acts as a vertical divider after the color
        ' button.
        Dim colorVertBar As New ToolStripControlHost(New Panel() With {.Width = 7, .Height = 42, .BackColor = Color.FromArgb(160, 160, 175)})
        colorVertBar.Padding = New Padding(4, 4, 4, 4)
        _toolStrip.Items.Add(colorVertBar)

        ' --- DISEGNO ---
        _toolStrip.Items.Add(MakeEntityToolBtn("Linea", MiniCAD.Localization.Loc.T("MainForm_Toolbar_LineTooltip"), "Linea", Sub() StartRepeatable(Function() New DrawLineCommand(_canvas)), displayText:=MiniCAD.Localization.Loc.T("MainForm_Toolbar_LineLabel")))
        _toolStrip.Items.Add(MakeEntityToolBtn("Cerchio", MiniCAD.Localization.Loc.T("MainForm_Toolbar_CircleTooltip"), "Cerchio", Sub() StartRepeatable(Function() New DrawCircleCommand(_canvas)), displayText:=MiniCAD.Localization.Loc.T("MainForm_Toolbar_CircleLabel")))
        _toolStrip.Items.Add(MakeEntityToolBtn("Arco", MiniCAD.Localization.Loc.T("MainForm_Toolbar_ArcTooltip"), "Arco", Sub() StartRepeatable(Function() New DrawArcCommand(_canvas)), displayText:=MiniCAD.Localization.Loc.T("MainForm_Toolbar_ArcLabel")))
        _toolStrip.Items.Add(MakeEntityToolBtn("Polinea", MiniCAD.Localization.Loc.T("MainForm_Toolbar_PolylineTooltip"), "Polinea", Sub() StartRepeatable(Function() New DrawPolylineCommand(_canvas)), displayText:=MiniCAD.Localization.Loc.T("MainForm_Toolbar_PolylineLabel")))
        _toolStrip.Items.Add(MakeEntityToolBtn("Rettangolo", MiniCAD.Localization.Loc.T("MainForm_Toolbar_RectangleTooltip"), "Rettangolo", Sub() StartRepeatable(Function() New DrawRectangleCommand(_canvas)), displayText:=MiniCAD.Localization.Loc.T("MainForm_Toolbar_RectangleLabel")))
        _toolStrip.Items.Add(MakeEntityToolBtn("Poligono", MiniCAD.Localization.Loc.T("MainForm_Toolbar_PolygonTooltip"), "Poligono", Sub() StartRepeatable(Function() New DrawPolygonCommand(_canvas)), displayText:=MiniCAD.Localization.Loc.T("MainForm_Toolbar_PolygonLabel")))
        _toolStrip.Items.Add(MakeEntityToolBtn("Testo", MiniCAD.Localization.Loc.T("MainForm_Toolbar_TextTooltip"), "Testo", Sub() StartRepeatable(Function() New DrawTextCommand(_canvas)), displayText:=MiniCAD.Localization.Loc.T("MainForm_Toolbar_TextLabel")))
        _toolStrip.Items.Add(MakeEntityToolBtn("Quota", MiniCAD.Localization.Loc.T("MainForm_Toolbar_DimensionTooltip"), "Quota", Sub() StartRepeatable(Function() New DrawDimensionCommand(_canvas)), displayText:=MiniCAD.Localization.Loc.T("MainForm_Toolbar_DimensionLabel")))

        ' Label stato licenza (allineata a destra)
        _lblLicense = New Label() With {
            .AutoSize = False,
            .Size = New System.Drawing.Size(260, 50),
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = Color.FromArgb(210, 210, 220),
            .BackColor = Color.FromArgb(50, 50, 60),
            .Font = New Font("Segoe UI", 8.25F, FontStyle.Regular)
        }
        ' The label is filled and the restrictions are applied here, during setup. This requires
        ' _mnuSave, _mnuSaveAs, _mnuSaveDxf, _leftPanel and the offer menu items to exist before
        ' SetupToolStrip is called.
        RefreshLicenseLabel()
        ApplyDemoModeRestrictions()
        ApplyModuleRestrictions()
        ' Right alignment places the license label at the far end of the toolbar, 12 pixels from
        ' the edge.
        Dim licenseHost As New ToolStripControlHost(_lblLicense) With {
            .Alignment = ToolStripItemAlignment.Right,
            .Margin = New Padding(0, 0, 12, 0)
        }
        _toolStrip.Items.Add(licenseHost)

        AddHandler toolPanel.Resize, Sub(s, ev)
            ' Since the toolbar is not docked, it must be resized to the panel's width, or the
            ' right-aligned license label would not follow the window edge.
            _toolStrip.Width = toolPanel.Width
        End Sub

        _toolStrip.Renderer = New IconFillRenderer()
        toolPanel.Controls.Add(_toolStrip)
        Controls.Add(toolPanel)
    End Sub

    ''' <summary>
    ''' Crea un bottone toolbar con icona bitmap colorata che riflette il tipo di entità.
    ''' </summary>
    Private Function MakeEntityToolBtn(name As String, tooltip As String, entityType As String, action As Action, Optional backColor As Color? = Nothing, Optional displayText As String = Nothing) As ToolStripButton
        ' The icon is drawn in a 40-unit space and scaled by 0.65, so it fills 40 × 0.65 = 26
        ' pixels.
        Const iconSize = 26 ' lato icona ~65% di 40px

        ' Genera bitmap con l'icona colorata dell'entità
        Dim bmp As New Bitmap(iconSize, iconSize)
        Using g = Graphics.FromImage(bmp)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.Clear(Color.Transparent)
            g.ScaleTransform(0.65F, 0.65F)
            ' Nothing is passed as the color here, while the toggle variant passes a fixed dark
            ' color.
            DrawEntityIcon(g, entityType, Nothing)
        End Using

        ' The bitmap is handed to the button as its image and is not disposed here. The Graphics
        ' object above is disposed once drawing ends.
        Dim btn As New ToolStripButton() With {
            .Name = name,
            .ToolTipText = tooltip,
            .Text = If(displayText, name),
            .Image = bmp,
            .DisplayStyle = ToolStripItemDisplayStyle.ImageAndText,
            .TextImageRelation = TextImageRelation.ImageBeforeText,
            .TextAlign = System.Drawing.ContentAlignment.MiddleCenter,
            .ImageScaling = ToolStripItemImageScaling.None,
            .AutoSize = False,
            .Width = 88,
            .Height = 50,
            .Font = New System.Drawing.Font("Segoe UI", 9.0F, System.Drawing.FontStyle.Regular),
            .ForeColor = System.Drawing.Color.FromArgb(220, 220, 230),
            .BackColor = If(backColor, System.Drawing.Color.FromArgb(60, 60, 70)),
            .Tag = "StyledBtn"
        }
        ' The click is routed through a lambda so the caller's Action runs without the sender or
        ' event arguments.
        AddHandler btn.Click, Sub() action()
        Return btn
    End Function

    ''' <summary>
    ''' Crea un ToggleButton stilizzato (stessa grafica dei bottoni Nuovo/Zoom) con icona entità
    ''' colorata e sfondo che commuta tra due colori distinti: onColor (attivo) e offColor (disattivo).
    ''' </summary>
    Private Function MakeToggleStyledBtn(name As String, tooltip As String, iconType As String,
                                         offColor As Color, onColor As Color,
                                         initialState As Boolean,
                                         Optional displayText As String = Nothing) As ToolStripButton
        ' The same dark color is used for the icon strokes and the button text, so both stay
        ' readable on the orange and yellow backgrounds.
        Dim iconColor As Color = Color.FromArgb(35, 30, 20)

        Dim bmp As New Bitmap(26, 26)
        Using g = Graphics.FromImage(bmp)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.Clear(Color.Transparent)
            g.ScaleTransform(0.65F, 0.65F)
            DrawEntityIcon(g, iconType, iconColor)
        End Using

        Dim btn As New ToolStripButton() With {
            .Name = name, .ToolTipText = tooltip, .Text = If(displayText, name),
            .Image = bmp,
            .DisplayStyle = ToolStripItemDisplayStyle.ImageAndText,
            .TextImageRelation = TextImageRelation.ImageBeforeText,
            .TextAlign = System.Drawing.ContentAlignment.MiddleCenter,
            .ImageScaling = ToolStripItemImageScaling.None,
            .AutoSize = False,
            .Width = 88, .Height = 50,
            .Font = New System.Drawing.Font("Segoe UI", 9.0F, System.Drawing.FontStyle.Regular),
            .ForeColor = iconColor,
            .CheckOnClick = True,
            .Checked = initialState,
            .BackColor = If(initialState, onColor, offColor),
            .Tag = "StyledBtn"
        }
        ' Recoloring on CheckedChanged keeps the background in sync whether Checked changes from a
        ' click or from code. The lambda captures btn, onColor and offColor.
        AddHandler btn.CheckedChanged, Sub(s, ev)
            btn.BackColor = If(btn.Checked, onColor, offColor)
        End Sub
        Return btn
    End Function

    ''' <summary>
    ''' Crea una bitmap quadrata (size×size px) con un riquadro colorato (fillColor) e bordo chiaro.
    ''' Usata dal bottone colore della toolbar per mostrare il colore corrente.
    ''' </summary>
    Private Shared Function MakeColorSwatchBitmap(size As Integer, fillColor As Color) As Bitmap
        Dim bmp As New Bitmap(size, size)
        Using g = Graphics.FromImage(bmp)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.Clear(Color.Transparent)
            ' Sfondo trasparente, il riquadro quasi quadrato (margine 6 px, come le icone entità 40px)
            g.ScaleTransform(size / 40.0F, size / 40.0F)
            ' Riquadro colore
            Using fillBrush = New SolidBrush(fillColor)
                ' The fill and the border share the same rectangle, so the 2-unit pen, about 1.3
                ' pixels at size 26, outlines the fill's edge.
                g.FillRectangle(fillBrush, 6.0F, 6.0F, 28.0F, 28.0F)
            End Using
            ' Bordo chiaro coerente con il tema scuro della toolbar
            Using borderPen = New Pen(Color.FromArgb(230, 230, 240), 2.0F)
                g.DrawRectangle(borderPen, 6.0F, 6.0F, 28.0F, 28.0F)
            End Using
        End Using
        ' The caller owns the returned bitmap. The toolbar sets it as the color button's image.
        Return bmp
    End Function
End Class
End Namespace
