' Builds the main window's left column of command buttons and its bottom status bar, and keeps
' them in step with the drawing canvas. SetupLeftPanel creates the buttons, wires each one to its
' command handler, and then calls UpdateAIButtonsState to gate the two AI buttons on whether an
' OpenAI key is configured. SetupStatusBar reads the canvas OSNAP state while it builds the toggle
' buttons, so _canvas must exist before it runs. WireCanvasEvents routes canvas events into the
' status labels and the inline coordinate box. Text typed in that box is parsed by
' TryParseCoordinateEntry, converted to internal units and document scale, and injected into the
' canvas as a point.
Imports MiniCAD.Drawing
Imports MiniCAD.Localization

Namespace MiniCAD.Forms
Partial Public Class MainForm
    Inherits Form

    ' ════════════════════════════════════════════════════════════
    '  LEFT COMMAND PANEL
    ' ════════════════════════════════════════════════════════════

    Private Sub SetupLeftPanel()
        ' Both colours are shared by every button. The hover colour takes effect only through
        ' FlatAppearance, which applies because each button uses FlatStyle.Flat.
        Dim btnNormalBg As Color = Color.FromArgb(70, 70, 70)
        Dim btnHoverBg As Color = Color.FromArgb(100, 100, 100)

        ' The panel is 50 px wide, matching the square buttons. AutoScroll matters because the
        ' buttons stack to 17 × 50 = 850 px, so a shorter window gets a scrollbar instead of
        ' clipping the lower commands.
        _leftPanel = New Panel With {
            .Width = 50,
            .Dock = DockStyle.Left,
            .BackColor = Color.FromArgb(45, 45, 45),
            .AutoScroll = True
        }

        ' Each button's slot comes from its index. Button i sits at y = (i - 1) * 50, so button 1
        ' is at 0 and button 17 is at 800, with no gaps between them.
        For i As Integer = 1 To 17 ' 17 square buttons
            Dim btnIndex As Integer = i
            Dim btn As New Button With {
                .Text = btnIndex.ToString(),
                .Size = New Size(50, 50),
                .Location = New Point(0, (btnIndex - 1) * 50),
                .FlatStyle = FlatStyle.Flat,
                .BackColor = btnNormalBg,
                .ForeColor = Color.White,
                .Font = New Font("Segoe UI", 11, FontStyle.Bold),
                .TextAlign = ContentAlignment.MiddleCenter,
                .Cursor = Cursors.Hand
            }
            ' Each border is 1 px, so adjacent 50 px buttons show a thin separator line between
            ' them.
            btn.FlatAppearance.BorderColor = Color.FromArgb(50, 50, 50)
            btn.FlatAppearance.BorderSize = 1
            btn.FlatAppearance.MouseOverBackColor = btnHoverBg

            ' Every numbered branch follows the same pattern. It loads an icon from Resources
            ' under the startup folder and clears the text so the number does not draw over the
            ' image. If the file is absent, it shows a fallback glyph or letters in its own font.
            ' It then attaches a 400 ms tooltip and a click handler.
            If btnIndex = 1 Then
                ' .ico files are loaded through Icon and converted with ToBitmap, because
                ' BackgroundImage needs an Image. The .png branches further down load directly
                ' with Image.FromFile.
                Dim equipmentIconPath As String = System.IO.Path.Combine(Application.StartupPath, "Resources", "AcadSelector", "NuovoI.ico")
                If System.IO.File.Exists(equipmentIconPath) Then
                    Dim equipmentIcon As New Icon(equipmentIconPath)
                    btn.BackgroundImage = equipmentIcon.ToBitmap()
                    btn.BackgroundImageLayout = ImageLayout.Zoom
                    ' The text is cleared only when the icon exists. Otherwise the default index
                    ' number shown on the button is replaced by the fallback glyph below.
                    btn.Text = ""
                Else
                    ' The fallback symbol uses Segoe UI Symbol at a larger size so that the single
                    ' glyph fills the 50 px square.
                    btn.Text = "🗂"
                    btn.Font = New Font("Segoe UI Symbol", 16)
                End If
                ' Each branch creates a separate ToolTip instance. Buttons 13 and 15 keep theirs
                ' in fields so the tooltip text can be swapped later.
                Dim equipmentTooltip As New ToolTip With {
                    .InitialDelay = 400
                }
                equipmentTooltip.SetToolTip(btn, Loc.T("MainForm_LeftPanel_InsertEquipmentTooltip"))
                ' Button 1 is the only button routed to OnInsertCatalogBlock. Each numbered branch
                ' gets exactly one handler.
                AddHandler btn.Click, AddressOf OnInsertCatalogBlock
            ElseIf btnIndex = 2 Then
                Dim positionsIconPath As String = System.IO.Path.Combine(Application.StartupPath, "Resources", "AcadSelector", "Posizioni.ico")
                If System.IO.File.Exists(positionsIconPath) Then
                    Dim positionsIcon As New Icon(positionsIconPath)
                    btn.BackgroundImage = positionsIcon.ToBitmap()
                    btn.BackgroundImageLayout = ImageLayout.Zoom
                    btn.Text = ""
                Else
                    btn.Text = "#"
                    btn.Font = New Font("Segoe UI", 14, FontStyle.Bold)
                End If
                Dim positionsTooltip As New ToolTip With {
                    .InitialDelay = 400
                }
                positionsTooltip.SetToolTip(btn, Loc.T("MainForm_LeftPanel_InsertPositionsTooltip"))
                AddHandler btn.Click, AddressOf OnNumberBlock
            ElseIf btnIndex = 3 Then
                Dim editBlockIconPath As String = System.IO.Path.Combine(Application.StartupPath, "Resources", "AcadSelector", "EditBlock.ico")
                If System.IO.File.Exists(editBlockIconPath) Then
                    Dim editBlockIcon As New Icon(editBlockIconPath)
                    btn.BackgroundImage = editBlockIcon.ToBitmap()
                    btn.BackgroundImageLayout = ImageLayout.Zoom
                    btn.Text = ""
                Else
                    btn.Text = "✏"
                    btn.Font = New Font("Segoe UI Symbol", 18)
                End If
                Dim editBlockTooltip As New ToolTip With {
                    .InitialDelay = 400
                }
                editBlockTooltip.SetToolTip(btn, Loc.T("MainForm_LeftPanel_EditBlockTooltip"))
                AddHandler btn.Click, AddressOf OnEditBlock

            ElseIf btnIndex = 4 Then
                ' From button 4 onward most icons come from the Icons folder as PNG, while buttons
                ' 1–3 and 6 use .ico files under AcadSelector.
                Dim localeIconPath As String = System.IO.Path.Combine(Application.StartupPath, "Resources", "Icons", "Locali.png")
                If System.IO.File.Exists(localeIconPath) Then
                    btn.BackgroundImage = Image.FromFile(localeIconPath)
                    btn.BackgroundImageLayout = ImageLayout.Zoom
                    btn.Text = ""
                Else
                    btn.Text = "▣"
                    btn.Font = New Font("Segoe UI Symbol", 18)
                End If
                Dim localeTooltip As New ToolTip With {
                    .InitialDelay = 400
                }
                localeTooltip.SetToolTip(btn, Loc.T("MainForm_LeftPanel_DrawLocaleTooltip"))
                AddHandler btn.Click, AddressOf OnDrawLocale

            ElseIf btnIndex = 5 Then
                Dim populate3DIconPath As String = System.IO.Path.Combine(Application.StartupPath, "Resources", "Icons", "3D.png")
                If System.IO.File.Exists(populate3DIconPath) Then
                    btn.BackgroundImage = Image.FromFile(populate3DIconPath)
                    btn.BackgroundImageLayout = ImageLayout.Zoom
                    btn.Text = ""
                Else
                    btn.Text = "3D"
                    btn.Font = New Font("Segoe UI", 10, FontStyle.Bold)
                End If
                Dim populate3DTooltip As New ToolTip With {
                    .InitialDelay = 400
                }
                populate3DTooltip.SetToolTip(btn, Loc.T("MainForm_LeftPanel_Populate3DTooltip"))
                AddHandler btn.Click, AddressOf OnPopulate3DBlocks

            ElseIf btnIndex = 6 Then
                Dim legendIconPath As String = System.IO.Path.Combine(Application.StartupPath, "Resources", "AcadSelector", "Legenda.ico")
                If System.IO.File.Exists(legendIconPath) Then
                    Dim legendIcon As New Icon(legendIconPath)
                    btn.BackgroundImage = legendIcon.ToBitmap()
                    btn.BackgroundImageLayout = ImageLayout.Zoom
                    btn.Text = ""
                Else
                    btn.Text = "▦"
                    btn.Font = New Font("Segoe UI Symbol", 16)
                End If
                Dim legendTooltip As New ToolTip With {
                    .InitialDelay = 400
                }
                legendTooltip.SetToolTip(btn, Loc.T("MainForm_LeftPanel_LegendTooltip"))
                AddHandler btn.Click, AddressOf OnGenerateTabella
            ElseIf btnIndex = 7 Then
                Dim attachmentsIconPath As String = System.IO.Path.Combine(Application.StartupPath, "Resources", "Icons", "Attacchi.png")
                If System.IO.File.Exists(attachmentsIconPath) Then
                    btn.BackgroundImage = Image.FromFile(attachmentsIconPath)
                    btn.BackgroundImageLayout = ImageLayout.Zoom
                    btn.Text = ""
                Else
                    btn.Text = "⚡"
                    btn.Font = New Font("Segoe UI Symbol", 18)
                End If
                Dim attachmentsTooltip As New ToolTip With {
                    .InitialDelay = 400
                }
                attachmentsTooltip.SetToolTip(btn, Loc.T("MainForm_LeftPanel_AttachmentsTooltip"))
                AddHandler btn.Click, AddressOf OnMoveSubBlock
            ElseIf btnIndex = 8 Then
                Dim attributesIconPath As String = System.IO.Path.Combine(Application.StartupPath, "Resources", "Icons", "Occasionale.png")
                If System.IO.File.Exists(attributesIconPath) Then
                    btn.BackgroundImage = Image.FromFile(attributesIconPath)
                    btn.BackgroundImageLayout = ImageLayout.Zoom
                    btn.Text = ""
                Else
                    btn.Text = "🏷"
                    btn.Font = New Font("Segoe UI Symbol", 16)
                End If
                Dim attributesTooltip As New ToolTip With {
                    .InitialDelay = 400
                }
                attributesTooltip.SetToolTip(btn, Loc.T("MainForm_LeftPanel_AssignAttributesTooltip"))
                AddHandler btn.Click, AddressOf OnAssignArticleAttributes
            ElseIf btnIndex = 9 Then
                Dim simboliIconPath As String = System.IO.Path.Combine(Application.StartupPath, "Resources", "Icons", "SimboliExe.png")
                If System.IO.File.Exists(simboliIconPath) Then
                    btn.BackgroundImage = Image.FromFile(simboliIconPath)
                    btn.BackgroundImageLayout = ImageLayout.Zoom
                    btn.Text = ""
                Else
                    btn.Text = "ES"
                    btn.Font = New Font("Segoe UI", 11, FontStyle.Bold)
                End If
                Dim simboliTooltip As New ToolTip With {
                    .InitialDelay = 400
                }
                simboliTooltip.SetToolTip(btn, Loc.T("MainForm_LeftPanel_SimboliEsecutiviTooltip"))
                AddHandler btn.Click, AddressOf OnInsertSimboloEsecutivo
            ElseIf btnIndex = 10 Then
                Dim articoloIconPath As String = System.IO.Path.Combine(Application.StartupPath, "Resources", "Icons", "Fornitori.png")
                If System.IO.File.Exists(articoloIconPath) Then
                    btn.BackgroundImage = Image.FromFile(articoloIconPath)
                    btn.BackgroundImageLayout = ImageLayout.Zoom
                    btn.Text = ""
                Else
                    btn.Text = "NA"
                    btn.Font = New Font("Segoe UI", 11, FontStyle.Bold)
                End If
                Dim articoloTooltip As New ToolTip With {
                    .InitialDelay = 400
                }
                articoloTooltip.SetToolTip(btn, Loc.T("MainForm_LeftPanel_NuovoArticoloTooltip"))
                AddHandler btn.Click, AddressOf OnInsertNewArticolo
            ElseIf btnIndex = 12 Then
                Dim perspectiveIconPath As String = System.IO.Path.Combine(Application.StartupPath, "Resources", "Icons", "Prospettiva.png")
                If System.IO.File.Exists(perspectiveIconPath) Then
                    btn.BackgroundImage = Image.FromFile(perspectiveIconPath)
                    btn.BackgroundImageLayout = ImageLayout.Zoom
                    btn.Text = ""
                Else
                    btn.Text = "PR"
                    btn.Font = New Font("Segoe UI", 12, FontStyle.Bold)
                End If
                Dim perspectiveTooltip As New ToolTip With {
                    .InitialDelay = 400
                }
                perspectiveTooltip.SetToolTip(btn, Loc.T("MainForm_LeftPanel_PerspectiveTooltip"))
                AddHandler btn.Click, AddressOf OnPerspectiveView
            ElseIf btnIndex = 13 Then
                Dim renderingIconPath As String = System.IO.Path.Combine(Application.StartupPath, "Resources", "Icons", "Rendering.png")
                If System.IO.File.Exists(renderingIconPath) Then
                    btn.BackgroundImage = Image.FromFile(renderingIconPath)
                    btn.BackgroundImageLayout = ImageLayout.Zoom
                    btn.Text = ""
                Else
                    btn.Text = "FR"
                    btn.Font = New Font("Segoe UI", 12, FontStyle.Bold)
                End If
                ' This ToolTip is kept in _ttAIPhotoReal after the branch, because
                ' UpdateAIButtonsState must call SetToolTip on the same instance to replace the
                ' text rather than stack a second tooltip.
                Dim rh As New ToolTip With {.InitialDelay = 400}
                rh.SetToolTip(btn, Loc.T("MainForm_LeftPanel_AIPhotoRealTooltip"))
                AddHandler btn.Click, AddressOf OnAIPhotoReal
                ' Storing the button lets UpdateAIButtonsState change Enabled later without
                ' searching the panel's controls.
                _btnAIPhotoReal = btn
                _ttAIPhotoReal = rh
            ElseIf btnIndex = 14 Then
                ' Cartigli
                Dim cartigliIconPath As String = System.IO.Path.Combine(Application.StartupPath,
                    "Resources", "Icons", "Cartigli.png")
                If System.IO.File.Exists(cartigliIconPath) Then
                    btn.BackgroundImage = Image.FromFile(cartigliIconPath)
                    btn.BackgroundImageLayout = ImageLayout.Zoom
                    btn.Text = ""
                Else
                    btn.Text = "CG"
                    btn.Font = New Font("Segoe UI", 11, FontStyle.Bold)
                End If
                Dim cartigliTooltip As New ToolTip With {
                    .InitialDelay = 400
                }
                cartigliTooltip.SetToolTip(btn, Loc.T("MainForm_LeftPanel_CartigliTooltip"))
                AddHandler btn.Click, AddressOf OnInsertCartiglio
            ElseIf btnIndex = 15 Then
                ' AI Rendering
                Dim aiIconPath As String = System.IO.Path.Combine(Application.StartupPath,
                    "Resources", "Icons", "AI.png")
                If System.IO.File.Exists(aiIconPath) Then
                    btn.BackgroundImage = Image.FromFile(aiIconPath)
                    btn.BackgroundImageLayout = ImageLayout.Zoom
                    btn.Text = ""
                Else
                    btn.Text = "AI"
                    btn.Font = New Font("Segoe UI", 12, FontStyle.Bold)
                End If
                Dim aiRenderTooltip As New ToolTip With {.InitialDelay = 400}
                aiRenderTooltip.SetToolTip(btn, Loc.T("MainForm_LeftPanel_AIRenderingTooltip"))
                AddHandler btn.Click, AddressOf OnAIRendering
                ' Button 15 is the second AI-gated button. It is stored together with its tooltip
                ' for the same reason as button 13.
                _btnAIRendering = btn
                _ttAIRendering = aiRenderTooltip

            ElseIf btnIndex = 16 Then
                Dim offertaIconPath As String = System.IO.Path.Combine(Application.StartupPath,
                    "Resources", "Icons", "export.png")
                If System.IO.File.Exists(offertaIconPath) Then
                    btn.BackgroundImage = Image.FromFile(offertaIconPath)
                    btn.BackgroundImageLayout = ImageLayout.Zoom
                    btn.Text = ""
                Else
                    btn.Text = "€"
                    btn.Font = New Font("Segoe UI", 14, FontStyle.Bold)
                End If
                Dim offertaTooltip As New ToolTip With {
                    .InitialDelay = 400
                }
                offertaTooltip.SetToolTip(btn, Loc.T("MainForm_LeftPanel_CreaOffertaTooltip"))
                AddHandler btn.Click, AddressOf OnCreaOfferta

            ElseIf btnIndex = 17 Then
                Dim syncIconPath As String = System.IO.Path.Combine(Application.StartupPath,
                    "Resources", "Icons", "Sync.png")
                If System.IO.File.Exists(syncIconPath) Then
                    btn.BackgroundImage = Image.FromFile(syncIconPath)
                    btn.BackgroundImageLayout = ImageLayout.Zoom
                    btn.Text = ""
                Else
                    btn.Text = "⟲"
                    btn.Font = New Font("Segoe UI Symbol", 18)
                End If
                Dim syncTooltip As New ToolTip With {
                    .InitialDelay = 400
                }
                syncTooltip.SetToolTip(btn, Loc.T("MainForm_LeftPanel_SyncOffertaTooltip"))
                AddHandler btn.Click, AddressOf OnSyncOfferta

            Else
                ' Any index without a branch gets an empty caption and a lambda handler that shows
                ' the localized "command not implemented" message box, titled MiniCAD.
                btn.Text = ""
                AddHandler btn.Click,
                    Sub(s, ev)
                        MessageBox.Show(Loc.T("MainForm_Msg_CommandNotImplemented"),
                                        "MiniCAD", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End Sub
            End If

            ' Buttons are added in index order. With their explicit Location values, this order
            ' does not affect where they appear.
            _leftPanel.Controls.Add(btn)
        Next

        ' The panel is added to the form's controls only after all 17 buttons exist.
        Me.Controls.Add(_leftPanel)
        ' This runs after the loop so that _btnAIPhotoReal and _btnAIRendering are already
        ' assigned. Passing True allows the missing-key warning to appear once at startup.
        UpdateAIButtonsState(showWarningIfDisabled:=True)

    End Sub

    ''' <summary>
    ''' Enables or disables both AI buttons from the current API key and swaps their tooltips
    ''' between the command text and a shared "disabled" explanation. It can be called again at any
    ''' time to re-sync after the key setting changes. The warning is opt-in, so such later calls
    ''' stay silent by default.
    ''' </summary>
    Private Sub UpdateAIButtonsState(Optional showWarningIfDisabled As Boolean = False)

        ' A key that is null, empty or only whitespace counts as missing, so both AI buttons are
        ' disabled.
        Dim hasOpenAiKey As Boolean = Not String.IsNullOrWhiteSpace(AppSettings.OpenAiApiKey)
        Dim disabledTip = Loc.T("MainForm_Msg_AIDisabledTooltip")

        ' The null checks let this method run before SetupLeftPanel has created the buttons
        ' without throwing.
        If _btnAIPhotoReal IsNot Nothing Then
            _btnAIPhotoReal.Enabled = hasOpenAiKey
            If _ttAIPhotoReal IsNot Nothing Then
                _ttAIPhotoReal.SetToolTip(_btnAIPhotoReal,
                    If(hasOpenAiKey, Loc.T("MainForm_LeftPanel_AIPhotoRealTooltip"), disabledTip))
            End If
        End If

        If _btnAIRendering IsNot Nothing Then
            _btnAIRendering.Enabled = hasOpenAiKey
            If _ttAIRendering IsNot Nothing Then
                _ttAIRendering.SetToolTip(_btnAIRendering,
                    If(hasOpenAiKey, Loc.T("MainForm_LeftPanel_AIRenderingTooltip"), disabledTip))
            End If
        End If

        ' The dialog appears only if three things are all true: no key is set, the caller asked
        ' for the warning, and the user has not previously suppressed it.
        If Not hasOpenAiKey Then
            If showWarningIfDisabled AndAlso Not AppSettings.SuppressNoOpenAiKeyWarning Then

                ' Using disposes the modal dialog once it closes. DontShowAgain is read inside the
                ' block, before disposal.
                Using warningDialog As New NoOpenAiKeyWarningDialog(Loc.T("MainForm_Msg_NoOpenAiKeyBody"))
                    warningDialog.ShowDialog(Me)
                    ' Ticking the checkbox persists the suppression through AppSettings, so later
                    ' calls with showWarningIfDisabled=True skip the dialog.
                    If warningDialog.DontShowAgain Then
                        AppSettings.SaveSuppressNoOpenAiKeyWarning(True)
                    End If
                End Using
            End If
        End If

    End Sub

    ' ════════════════════════════════════════════════════════════
    '  STATUS BAR
    ' ════════════════════════════════════════════════════════════

    ' ── Inline coordinate entry textbox ───────────────────

    Private Sub SetupStatusBar()

        ' The strip's background colour (40,40,55) is also the inactive OSNAP button background
        ' set in UpdateOsnapButtonAppearance, so inactive toggles blend into the bar.
        _statusBar = New StatusStrip With {
            .BackColor = Color.FromArgb(40, 40, 55)
        }

        ' Spring makes the prompt label absorb all free width, pushing the fixed-width labels and
        ' OSNAP buttons to the right.
        _lblPrompt = New ToolStripStatusLabel(Loc.T("MainForm_Status_Ready")) With {
            .ForeColor = Color.LightYellow,
            .Spring = True,
            .TextAlign = ContentAlignment.MiddleLeft
        }
        ' The initial coordinate and zoom text is formatted with placeholder values (0,0 and 100).
        ' The CoordinatesChanged handler overwrites both on the first mouse move.
        _lblCoords = New ToolStripStatusLabel(Loc.T("MainForm_Status_Coords", 0.0, 0.0)) With {
            .ForeColor = Color.LightGray, .Width = 180,
            .BorderSides = ToolStripStatusLabelBorderSides.Left
        }
        _lblSnap = New ToolStripStatusLabel(Loc.T("MainForm_Status_SnapOn")) With {
            .ForeColor = Color.LimeGreen, .Width = 75,
            .BorderSides = ToolStripStatusLabelBorderSides.Left
        }
        _lblZoom = New ToolStripStatusLabel(Loc.T("MainForm_Status_Zoom", 100)) With {
            .ForeColor = Color.LightGray, .Width = 90,
            .BorderSides = ToolStripStatusLabelBorderSides.Left
        }
        _lblSelection = New ToolStripStatusLabel(Loc.T("MainForm_Status_Selection", 0)) With {
            .ForeColor = Color.LightGray, .Width = 65,
            .BorderSides = ToolStripStatusLabelBorderSides.Left
        }

        ' ── Coordinate entry label and inline textbox ─────────────
        Dim lblCoordPrompt As New ToolStripStatusLabel(Loc.T("MainForm_Status_CoordEntryLabel")) With {
            .ForeColor = Color.LightGray,
            .BorderSides = ToolStripStatusLabelBorderSides.Left
        }
        ' This inline textbox receives typed coordinates, either by a direct click or when
        ' OnCoordinateTypingStarted pre-fills it from the canvas.
        _txtCoordEntry = New ToolStripTextBox With {
            .Width = 130,
            .ToolTipText = Loc.T("MainForm_Status_CoordEntryTooltip")
        }
        ' Only KeyDown is handled. Typing accumulates normally, and the parsing path runs only
        ' when the user presses Enter.
        AddHandler _txtCoordEntry.KeyDown, AddressOf OnCoordEntryKeyDown

        ' The array order is the left-to-right order on the strip: prompt, entry label, entry box,
        ' then the four fixed-width readouts.
        _statusBar.Items.AddRange(New ToolStripItem() {
            _lblPrompt, lblCoordPrompt, _txtCoordEntry, _lblCoords, _lblSnap, _lblZoom, _lblSelection
        })

        ' ── OSNAP toggle buttons ───────────────────────────────────────────────
        _statusBar.Items.Add(New ToolStripStatusLabel With {
            .BorderSides = ToolStripStatusLabelBorderSides.Left, .Width = 1
        })

        ' Each call registers the button in _osnapButtons under its OsnapType and styles it from
        ' the canvas's current enabled set before adding it.
        _statusBar.Items.Add(MakeOsnapStatusButton("END", Loc.T("MainForm_Osnap_EndPointTooltip"), OsnapType.EndPoint))
        _statusBar.Items.Add(MakeOsnapStatusButton("MID", Loc.T("MainForm_Osnap_MidPointTooltip"), OsnapType.MidPoint))
        _statusBar.Items.Add(MakeOsnapStatusButton("CEN", Loc.T("MainForm_Osnap_CenterTooltip"), OsnapType.Center))
        _statusBar.Items.Add(MakeOsnapStatusButton("QUAD", Loc.T("MainForm_Osnap_QuadrantTooltip"), OsnapType.Quadrant))
        _statusBar.Items.Add(MakeOsnapStatusButton("NODE", Loc.T("MainForm_Osnap_NodeTooltip"), OsnapType.NodePoint))
        _statusBar.Items.Add(MakeOsnapStatusButton("NEAR", Loc.T("MainForm_Osnap_NearestTooltip"), OsnapType.Nearest))
        _statusBar.Items.Add(MakeOsnapStatusButton("INT", Loc.T("MainForm_Osnap_IntersectionTooltip"),
                                                   OsnapType.Intersection))
        _statusBar.Items.Add(MakeOsnapStatusButton("PERP", Loc.T("MainForm_Osnap_PerpendicularTooltip"),
                                                   OsnapType.Perpendicular))
        _statusBar.Items.Add(MakeOsnapStatusButton("TAN", Loc.T("MainForm_Osnap_TangentTooltip"), OsnapType.Tangent))

        Me.Controls.Add(_statusBar)
    End Sub


    ''' <summary>
    ''' Builds one fixed-width text button for an OSNAP mode. All of them share OnToggleOsnap as
    ''' their click handler. The tooltip is prefixed with "OSNAP ", so for example the END button
    ''' reads "OSNAP " followed by the localized end-point text.
    ''' </summary>
    Private Function MakeOsnapStatusButton(abbrev As String, tooltip As String, t As OsnapType) As ToolStripButton
        Dim btn As New ToolStripButton() With {
            .Text = abbrev,
            .ToolTipText = "OSNAP " & tooltip,
            .DisplayStyle = ToolStripItemDisplayStyle.Text,
            .AutoSize = False,
            .Width = 38,
            .Font = New Font("Segoe UI", 7.5F, FontStyle.Bold)
        }
        AddHandler btn.Click, AddressOf OnToggleOsnap
        ' The indexer assigns rather than adds, so registering the same OsnapType twice replaces
        ' the earlier button instead of throwing. The dictionary must already be created before
        ' this runs.
        _osnapButtons(t) = btn
        ' Set initial active/inactive appearance
        UpdateOsnapButtonAppearance(btn, _canvas.Osnap.EnabledTypes.Contains(t))
        Return btn
    End Function

    Private Sub UpdateOsnapButtonAppearance(btn As ToolStripButton, active As Boolean)
        ' Active toggles are green text on a dark green background. Inactive ones are gray text on
        ' the status bar's own colour.
        btn.ForeColor = If(active, Color.LimeGreen, Color.Gray)
        btn.BackColor = If(active, Color.FromArgb(55, 75, 55), Color.FromArgb(40, 40, 55))
    End Sub

    Private Sub RefreshOsnapButtons()
        ' Re-reads every registered button's state from _canvas.Osnap.EnabledTypes. Call this
        ' after the enabled set changes by any path other than the individual button builders.
        For Each kvp As KeyValuePair(Of OsnapType, ToolStripButton) In _osnapButtons
            UpdateOsnapButtonAppearance(kvp.Value, _canvas.Osnap.EnabledTypes.Contains(kvp.Key))
        Next
    End Sub

    ''' <summary>
    ''' Called when the user starts typing coordinate digits while the drawing
    ''' canvas has focus.  Focuses the inline textbox and pre-fills it with the
    ''' first typed character so the user can continue typing without clicking first.
    ''' </summary>
    Private Sub OnCoordinateTypingStarted(sender As Object, ch As Char)
        ' Pre-fill the textbox with the initial character
        _txtCoordEntry.Text = ch.ToString()
        ' Focus is given after the text is set so the textbox receives the user's following
        ' keystrokes.
        _txtCoordEntry.Focus()
        ' Move caret so subsequent keystrokes go to the end of the pre-filled text.
        If _txtCoordEntry.TextBox IsNot Nothing Then
            ' ToolStripTextBox wraps a hosted TextBox, and the caret is only reachable through it.
            ' Placing it at the end means a pre-filled "1" followed by typing "0" yields "10"
            ' rather than "01".
            _txtCoordEntry.TextBox.SelectionStart = _txtCoordEntry.Text.Length
            _txtCoordEntry.TextBox.SelectionLength = 0
        End If
    End Sub

    Private Sub OnCoordEntryKeyDown(sender As Object, e As KeyEventArgs)
        ' Only Enter is handled. All other keys fall through to normal textbox editing.
        If e.KeyCode = Keys.Enter Then
            ' SuppressKeyPress stops the Enter keystroke from also reaching the textbox itself.
            e.SuppressKeyPress = True

            Dim txt As String = _txtCoordEntry.Text.Trim()
            ' The box is cleared before parsing, so invalid input is discarded too and the user
            ' must retype it after seeing the error prompt.
            _txtCoordEntry.Text = "" ' Clear the box immediately

            ' Blank or whitespace-only input does nothing: the prompt is unchanged and focus stays
            ' in the box.
            If txt.Length = 0 Then Return

            Dim dx As Double = 0, dy As Double = 0, z As Double = 0
            ' On failure only the prompt label changes. No point is injected, the elevation is
            ' untouched, and focus stays in the textbox.
            If Not TryParseCoordinateEntry(txt, dx, dy, z) Then
                _lblPrompt.Text = Loc.T("MainForm_Status_InvalidCoords")
                Return
            End If

            ' Update elevation for new primitives and inject the point
            _canvas.Document.CurrentElevation = z

            ' Pass the coordinates directly to the canvas
            _canvas.InjectPoint(_canvas.ResolveTypedPoint(dx, dy))

            ' Restore focus to drawing canvas
            _canvas.Focus()
        End If
    End Sub

    ' ════════════════════════════════════════════════════════════
    '  COORDINATE ENTRY PARSING
    ' ════════════════════════════════════════════════════════════
    Private Function TryParseCoordinateEntry(text As String, ByRef dx As Double, ByRef dy As Double,
                                            ByRef z As Double) As Boolean
        ' Commas and semicolons both separate values, and empty pieces are dropped. For example,
        ' "10,,20" yields two parts, just like "10,20". Because parsing uses InvariantCulture, the
        ' decimal mark is always a dot, as in "12.5;7".
        Dim parts() As String = text.Split(New Char() {","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
        ' Exactly two or three values are accepted. "5" or "1,2,3,4" return False before any
        ' number is parsed.
        If parts.Length < 2 OrElse parts.Length > 3 Then Return False
        ' NumberStyles.Float accepts a leading sign, a decimal point, an exponent and surrounding
        ' spaces, but not thousands separators. "-1.5e2" parses as -150.
        If Not Double.TryParse(parts(0).Trim(), Globalization.NumberStyles.Float,
                               Globalization.CultureInfo.InvariantCulture, dx) Then Return False
        If Not Double.TryParse(parts(1).Trim(), Globalization.NumberStyles.Float,
                               Globalization.CultureInfo.InvariantCulture, dy) Then Return False

        ' Convert typed values from current units to mm, applying the document scale.
        Dim units = _canvas.Document.Units
        ' Each typed value is first converted from the document's unit to internal millimetres,
        ' then multiplied by DrawingScale. For example, with scale 2 the converted value is
        ' doubled.
        Dim docScale = _canvas.Document.DrawingScale
        dx = UnitsSystem.ToInternalMm(dx, units) * docScale
        dy = UnitsSystem.ToInternalMm(dy, units) * docScale

        ' If a third value fails to parse, the method returns False after dx and dy have already
        ' been converted. The caller ignores them in that case.
        If parts.Length = 3 Then
            If Not Double.TryParse(parts(2).Trim(), Globalization.NumberStyles.Float,
                                   Globalization.CultureInfo.InvariantCulture, z) Then Return False
            ' An explicit z goes through the same unit and scale conversion as x and y. With only
            ' two values, z is set to the current elevation, so the caller's elevation assignment
            ' leaves it unchanged.
            z = UnitsSystem.ToInternalMm(z, units) * docScale
        Else
            ' Use current document elevation if not specified in typed coords
            z = _canvas.Document.CurrentElevation
        End If

        Return True
    End Function

    ' ════════════════════════════════════════════════════════════
    '  CANVAS EVENT WIRING
    ' ════════════════════════════════════════════════════════════

    Private Sub WireCanvasEvents()
        ' Every coordinate change also recomputes the zoom label from Viewport.Scale × 100 / 5. A
        ' viewport scale of 5 displays 100, and 2.5 displays 50.
        AddHandler _canvas.CoordinatesChanged,
            Sub(s, wx, wy)
                _lblCoords.Text = Loc.T("MainForm_Status_Coords", wx, wy)
                _lblZoom.Text = Loc.T("MainForm_Status_Zoom", _canvas.Viewport.Scale * 100.0 / 5.0)
            End Sub

        ' The canvas supplies prompt text already formed, and it replaces the status message
        ' directly.
        AddHandler _canvas.PromptChanged,
            Sub(s, prompt)
                _lblPrompt.Text = prompt
            End Sub

        AddHandler _canvas.SelectionChanged,
            Sub(s, count)
                _lblSelection.Text = Loc.T("MainForm_Status_Selection", count)
            End Sub

        AddHandler _canvas.DocumentChanged,
            Sub(s, e)
                UpdateTitle()
            End Sub

        ' Toggle selection button colour when the command mode changes.
        AddHandler _canvas.CommandModeChanged,
            Sub(s, isSel)
                ' The null check keeps this handler harmless when the selection button has not
                ' been created. When the mode is active, the button turns blue (60,100,170).
                ' Otherwise it returns to the dark (55,65,80) background.
                If _btnSeleziona IsNot Nothing Then
                    _btnSeleziona.BackColor = If(isSel,
                                                 Color.FromArgb(60, 100, 170),
                                                 Color.FromArgb(55, 65, 80))
                    _btnSeleziona.ForeColor = Color.White
                End If
            End Sub

        ' Wire the coordinate-typing handler
        AddHandler _canvas.CoordinateTypingStarted, AddressOf OnCoordinateTypingStarted

    End Sub

    ' ════════════════════════════════════════════════════════════
    '  OnNew / Title
    ' ════════════════════════════════════════════════════════════

    Private Sub OnNew(sender As Object, e As EventArgs)
        ' The user is asked about unsaved changes only when the document reports modifications.
        ' Yes saves and then clears, No clears without saving, and Cancel leaves everything
        ' untouched.
        If _canvas.Document.IsModified Then
            Dim r = MessageBox.Show(Loc.T("MainForm_Msg_UnsavedChangesNew"),
                                    Loc.T("MainForm_Title_NewDrawing"),
                                    MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
            If r = DialogResult.Yes Then OnSave(sender, e)
            If r = DialogResult.Cancel Then Return
        End If
        ' Clearing is followed by a fixed reset sequence. Selection and view are reset, and the
        ' default layers are restored, because the cleared document may otherwise lack them.
        _canvas.Document.Clear()
        ' Reset document units and scale to defaults after clear
        _canvas.Document.Units = DrawingUnits.Centimeters
        ' Units and scale are reset to Centimeters and 1.0 before SyncUnitsScaleCombos runs, so
        ' the combos display these defaults rather than the previous drawing's values.
        _canvas.Document.DrawingScale = 1.0
        _canvas.ClearSelection()
        _canvas.ResetView()
        ' This runs after Clear so that a new drawing starts with the standard layer set.
        EnsureDefaultLayersInDocument()
        SyncUnitsScaleCombos()
        UpdateTitle()
    End Sub
End Class
End Namespace
