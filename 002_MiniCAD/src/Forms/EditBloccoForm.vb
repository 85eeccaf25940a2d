' Modal dialog that edits the contents of one block definition: it explodes the chosen block
' reference into world-space primitives on a separate BlockEditCanvas, and on save writes
' inverse-transformed clones of them back into the definition. The constructor builds the status
' bar, toolbar and left command palette before loading entities, because the loader and every
' handler work through the edit canvas that BuildBody creates. Toolbar buttons, palette buttons
' and keyboard shortcuts all lead to the same canvas operations: ActivateCommand, Undo/Redo, zoom,
' and the grid, snap and osnap toggles. Canvas events feed the status labels. Saving replaces the
' definition's entity list, bumps the version counters of both the definition and the main
' document, and repaints the main canvas. Closing without saving asks for confirmation only when
' the edit document reports changes.
Imports MiniCAD.Drawing
Imports MiniCAD.Entities
Imports MiniCAD.Commands
Imports MiniCAD.Localization

Namespace MiniCAD.Forms

    ''' <summary>
    ''' Editor modale di definizione blocchi in stile AutoCAD BEDIT.
    ''' Ha una toolbar superiore, una barra di stato e due pannelli:
    ''' palette comandi (sinistra) e canvas (centro).
    ''' </summary>
    Friend Class EditBloccoForm

        ''' <summary>
        ''' The reference being edited; its insertion point, scales and rotation define the
        ''' world↔local transform used both when loading and when saving, and its Definition is the
        ''' object that saving rewrites.
        ''' </summary>
        Private ReadOnly _blockRef As BlockReference
        ''' <summary>
        ''' Main drawing canvas; it is read only for its layer table on load, and is told to bump
        ''' its version and repaint after a save so every instance of the block redraws.
        ''' </summary>
        Private ReadOnly _mainCanvas As DrawingCanvas

        ' ───────────────────────────────────────────────────────────────────────
        '  Costruttore
        ' ───────────────────────────────────────────────────────────────────────
        Public Sub New(blockRef As BlockReference, mainCanvas As DrawingCanvas)
            _blockRef = blockRef
            _mainCanvas = mainCanvas

            Text = Loc.T("EditBloccoForm_Title", blockRef.BlockName)
            Size = New Size(1140, 780)
            MinimumSize = New Size(720, 540)
            StartPosition = FormStartPosition.CenterParent
            BackColor = Color.FromArgb(35, 35, 50)
            ForeColor = Color.White
            ' KeyPreview lets OnKeyDown see shortcuts before the focused child control (for
            ' example the canvas) handles them.
            KeyPreview = True

            ' Must run before LoadBlockEntities: BuildBody creates the edit canvas, and the loader
            ' writes into that canvas's document and BasePoint.
            BuildUI()
            LoadBlockEntities()

            ' Deferred to Shown so the fit is computed once the form is displayed at its real size
            ' rather than during construction.
            AddHandler Me.Shown, Sub(s, e) _editCanvas.ZoomFit()
        End Sub

        ' ───────────────────────────────────────────────────────────────────────
        '  UI
        ' ───────────────────────────────────────────────────────────────────────
        Private Sub BuildUI()
            ' The status labels are created here, before the body, because WireCanvasEvents
            ' (called from BuildBody) attaches handlers that write to them.
            BuildStatusBar()
            BuildToolbar()
            BuildBody()
        End Sub

        Private Sub BuildStatusBar()
            Dim ss As New StatusStrip With {
                .BackColor = Color.FromArgb(22, 22, 36), .SizingGrip = False}
            ' Spring makes the prompt label absorb all leftover width, so the three fixed-width
            ' labels to its right stay aligned at the end of the strip.
            _lblPrompt = New ToolStripStatusLabel(Loc.T("EditBloccoForm_Status_Ready")) With {
                .ForeColor = Color.LightYellow, .Spring = True, .TextAlign = ContentAlignment.MiddleLeft}
            _lblCoords = New ToolStripStatusLabel(Loc.T("EditBloccoForm_Status_CoordsInit")) With {
                .ForeColor = Color.LightGray, .Width = 185, .BorderSides = ToolStripStatusLabelBorderSides.Left}
            _lblZoom = New ToolStripStatusLabel(Loc.T("EditBloccoForm_Status_ZoomInit")) With {
                .ForeColor = Color.LightGray, .Width = 90, .BorderSides = ToolStripStatusLabelBorderSides.Left}
            _lblSel = New ToolStripStatusLabel(Loc.T("EditBloccoForm_Status_SelInit")) With {
                .ForeColor = Color.LightGray, .Width = 65, .BorderSides = ToolStripStatusLabelBorderSides.Left}
            ss.Items.AddRange({_lblPrompt, _lblCoords, _lblZoom, _lblSel})
            Controls.Add(ss)
        End Sub

        Private Sub BuildToolbar()
            Dim toolStrip As New ToolStrip With {
                .Dock = DockStyle.Top, .BackColor = Color.FromArgb(28, 28, 46),
                .GripStyle = ToolStripGripStyle.Hidden, .Padding = New Padding(4, 2, 4, 2),
                .ImageScalingSize = New Size(16, 16)}

            ' 💾 Salva e chiudi
            Dim btnSave As New ToolStripButton With {
                .Text = Loc.T("EditBloccoForm_Btn_SaveClose"),
                .ToolTipText = Loc.T("EditBloccoForm_Tooltip_SaveClose"),
                .Font = New Font("Segoe UI", 9, FontStyle.Bold),
                .ForeColor = Color.White,
                .BackColor = Color.FromArgb(42, 92, 152),
                .DisplayStyle = ToolStripItemDisplayStyle.Text,
                .AutoSize = True, .Padding = New Padding(8, 0, 8, 0)}
            ' Save goes through the same routine as Ctrl+S; that routine sets DialogResult to OK
            ' so the unsaved-changes prompt in OnFormClosing is skipped.
            AddHandler btnSave.Click, AddressOf OnSaveAndClose

            ' ✖ Annulla
            Dim btnCancel As New ToolStripButton With {
                .Text = Loc.T("EditBloccoForm_Btn_CancelClose"),
                .ToolTipText = Loc.T("EditBloccoForm_Tooltip_CancelClose"),
                .Font = New Font("Segoe UI", 9),
                .ForeColor = Color.FromArgb(220, 100, 100),
                .DisplayStyle = ToolStripItemDisplayStyle.Text,
                .AutoSize = True, .Padding = New Padding(6, 0, 6, 0)}
            ' Cancel only closes; it leaves DialogResult unset, so OnFormClosing may still ask for
            ' confirmation and can keep the form open.
            AddHandler btnCancel.Click, Sub(s, e) Me.Close()

            Dim btnUndo As New ToolStripButton With {.Text = Loc.T("EditBloccoForm_Btn_Undo"), .ToolTipText = Loc.T("EditBloccoForm_Tooltip_Undo"),
                .ForeColor = Color.LightGray, .DisplayStyle = ToolStripItemDisplayStyle.Text, .AutoSize = True, .Padding = New Padding(6, 0, 6, 0)}
            AddHandler btnUndo.Click, Sub(s, e) _editCanvas.Undo()

            Dim btnRedo As New ToolStripButton With {.Text = Loc.T("EditBloccoForm_Btn_Redo"), .ToolTipText = Loc.T("EditBloccoForm_Tooltip_Redo"),
                .ForeColor = Color.LightGray, .DisplayStyle = ToolStripItemDisplayStyle.Text, .AutoSize = True, .Padding = New Padding(6, 0, 6, 0)}
            AddHandler btnRedo.Click, Sub(s, e) _editCanvas.Redo()

            ' These compact symbol buttons come from MakeTSBtn, which wires the given lambda to
            ' Click; each lambda reads the edit canvas only when clicked, so the canvas created
            ' later in BuildBody is the one used.
            Dim btnZoomFit As Object = MakeTSBtn("⊞", Loc.T("EditBloccoForm_Tooltip_ZoomFit"), Sub() _editCanvas.ZoomFit())
            Dim btnZoomIn As Object = MakeTSBtn("+", Loc.T("EditBloccoForm_Tooltip_ZoomIn"), Sub() _editCanvas.ZoomIn())
            Dim btnZoomOut As Object = MakeTSBtn("-", Loc.T("EditBloccoForm_Tooltip_ZoomOut"), Sub() _editCanvas.ZoomOut())
            ' The grid toggle asks for a full scene rebuild (InvalidateScene), while the osnap
            ' toggle below only calls Invalidate, and the snap toggle repaints nothing.
            Dim btnGrid As Object = MakeTSBtn("⊙", Loc.T("EditBloccoForm_Tooltip_GridToggle"), Sub()
                                                                                                _editCanvas.Grid.GridVisible = Not _editCanvas.Grid.GridVisible
                                                                                                _editCanvas.InvalidateScene()
                                                                                            End Sub)
            Dim btnSnap As Object = MakeTSBtn("⊕", Loc.T("EditBloccoForm_Tooltip_SnapToggle"), Sub() _editCanvas.Grid.SnapEnabled = Not _editCanvas.Grid.SnapEnabled)
            Dim btnOsnap As Object = MakeTSBtn("◎", Loc.T("EditBloccoForm_Tooltip_OsnapToggle"), Sub()
                                                                                                  _editCanvas.Osnap.OsnapEnabled = Not _editCanvas.Osnap.OsnapEnabled
                                                                                                  _editCanvas.Invalidate()
                                                                                              End Sub)

            toolStrip.Items.Add(btnSave)
            toolStrip.Items.Add(btnCancel)
            toolStrip.Items.Add(New ToolStripSeparator())
            toolStrip.Items.Add(btnUndo)
            toolStrip.Items.Add(btnRedo)
            toolStrip.Items.Add(New ToolStripSeparator())
            toolStrip.Items.Add(btnZoomFit)
            toolStrip.Items.Add(btnZoomIn)
            toolStrip.Items.Add(btnZoomOut)
            toolStrip.Items.Add(New ToolStripSeparator())
            toolStrip.Items.Add(btnGrid)
            toolStrip.Items.Add(btnSnap)
            toolStrip.Items.Add(btnOsnap)
            Controls.Add(toolStrip)
        End Sub

        ''' <summary>
        ''' Fixed 34×30 size with AutoSize off keeps all symbol buttons the same width regardless of
        ''' glyph; the Action parameter is adapted to the Click event signature.
        ''' </summary>
        Private Shared Function MakeTSBtn(symbol As String, tooltip As String, action As Action) As ToolStripButton
            Dim btn As New ToolStripButton With {
                .Text = symbol, .ToolTipText = tooltip,
                .DisplayStyle = ToolStripItemDisplayStyle.Text,
                .AutoSize = False, .Width = 34, .Height = 30,
                .Font = New Font("Segoe UI Symbol", 11),
                .ForeColor = Color.LightGray}
            AddHandler btn.Click, Sub(s, e) action()
            Return btn
        End Function

        Private Sub BuildBody()
            ' The canvas is created before the panels and wired at once, so its events already
            ' reach the status labels when entities are loaded.
            _editCanvas = New BlockEditCanvas() With {.Dock = DockStyle.Fill}
            WireCanvasEvents()

            ' AutoScroll lets the palette scroll vertically when the stacked buttons exceed the
            ' window height, which the form's minimum height makes likely.
            Dim leftPanel As New Panel With {
                .Width = 74, .Dock = DockStyle.Left, .BackColor = Color.FromArgb(36, 36, 52),
                .AutoScroll = True}
            BuildCommandButtons(leftPanel)

            Dim centerPanel As New Panel With {.Dock = DockStyle.Fill}
            centerPanel.Controls.Add(_editCanvas)
            Controls.Add(centerPanel)
            Controls.Add(leftPanel)
        End Sub

        Private Sub WireCanvasEvents()
            ' The zoom label is refreshed only here, so it changes when the cursor moves over the
            ' canvas, not when a zoom button is pressed; for example, a Viewport.Scale of 10 shows
            ' "Zoom: 200%".
            AddHandler _editCanvas.CoordinatesChanged, Sub(s, wx, wy)
                                                           _lblCoords.Text = $"X: {wx:F3}   Y: {wy:F3}"
                                                           _lblZoom.Text = $"Zoom: {_editCanvas.Viewport.Scale * 100 / 5:F0}%"
                                                       End Sub
            ' Command prompts raised by the canvas replace the status text directly;
            ' OnEraseSelected also writes to the same label.
            AddHandler _editCanvas.PromptChanged, Sub(s, prompt) _lblPrompt.Text = prompt
            AddHandler _editCanvas.SelectionChanged, Sub(s, count) _lblSel.Text = $"Sel: {count}"
        End Sub

        ' ─── Pulsanti pannello sinistro (con raggruppamento per sezione) ────────
        Private Sub BuildCommandButtons(panel As Panel)
            ' Running vertical cursor captured by the three lambdas below; each one places its
            ' control at y and then advances it. A section header adds 17, a separator 9 and a
            ' button 54, so the first button under the first header sits at y = 23.
            Dim y = 6

            ' Intestazione di sezione
            Dim addSection As Action(Of String) =
                Sub(title As String)
                    ' Headers span the full 70-pixel content width starting at x = 0, while
                    ' buttons are inset to x = 2 with width 66.
                    Dim lbl As New Label With {
                        .Text = title, .Location = New Point(0, y),
                        .Size = New Size(70, 15), .ForeColor = Color.FromArgb(115, 148, 210),
                        .Font = New Font("Segoe UI", 6.5F, FontStyle.Bold),
                        .TextAlign = ContentAlignment.MiddleCenter}
                    panel.Controls.Add(lbl)
                    y += 17
                End Sub

            ' Separatore sottile
            Dim addSep As Action =
                Sub()
                    ' A 1-pixel line drawn 3 pixels below the cursor, with the cursor moving 9 so
                    ' the next header has some space.
                    Dim p As New Panel With {
                        .Location = New Point(6, y + 3), .Size = New Size(58, 1),
                        .BackColor = Color.FromArgb(62, 72, 108)}
                    panel.Controls.Add(p)
                    y += 9
                End Sub

            ' Pulsante standard: icona Unicode + etichetta breve opzionale
            Dim addBtn As Action(Of String, String, String, Action) =
                Sub(symbol As String, shortLabel As String, tooltip As String, action As Action)
                    ' Button box size; BH also places the optional short label in the bottom 16
                    ' pixels of the button and sets the step (BH + 2) to the next button.
                    Const BW As Integer = 66
                    Const BH As Integer = 52

                    Dim btn As New Button With {
                        .Location = New Point(2, y),
                        .Size = New Size(BW, BH),
                        .FlatStyle = FlatStyle.Flat,
                        .BackColor = Color.FromArgb(48, 54, 72),
                        .ForeColor = Color.White,
                        .TextAlign = ContentAlignment.MiddleCenter,
                        .Cursor = Cursors.Hand,
                        .UseMnemonic = False
                    }
                    btn.FlatAppearance.BorderColor = Color.FromArgb(58, 68, 105)
                    btn.FlatAppearance.MouseOverBackColor = Color.FromArgb(65, 80, 128)

                    ' Icona grande del pulsante
                    btn.Text = symbol
                    btn.Font = New Font("Segoe UI Symbol", 14)

                    ' Etichetta breve nella parte bassa (opzionale)
                    If Not String.IsNullOrEmpty(shortLabel) Then
                        ' The short label is a separate control laid over the button's lower strip
                        ' instead of being part of the button text, which stays the large symbol.
                        Dim shortLbl As New Label With {
                            .Text = shortLabel,
                            .Location = New Point(btn.Location.X, btn.Location.Y + BH - 16),
                            .Size = New Size(BW, 14),
                            .ForeColor = Color.FromArgb(180, 200, 230),
                            .Font = New Font("Segoe UI", 6.5F),
                            .TextAlign = ContentAlignment.MiddleCenter,
                            .BackColor = Color.Transparent
                        }
                        ' Added to the panel before the button, which places it in front of the
                        ' button in the panel's z-order, so it is drawn over the button face.
                        panel.Controls.Add(shortLbl)
                    End If

                    ' The shared form tooltip component carries the long description; the button
                    ' itself shows only the symbol.
                    _toolTip.SetToolTip(btn, tooltip)
                    AddHandler btn.Click, Sub() action()
                    panel.Controls.Add(btn)
                    y += BH + 2
                End Sub

            ' ── SELEZIONE ────────────────────────────────────────────────────────────
            addSection(Loc.T("EditBloccoForm_Section_Selection"))
            ' Each drawing and navigation entry creates a fresh command bound to the edit canvas,
            ' so commands never act on the main drawing.
            addBtn("↖", Loc.T("EditBloccoForm_Btn_Select"), Loc.T("EditBloccoForm_Tooltip_Select"), Sub() _editCanvas.ActivateCommand(New SelectCommand(_editCanvas)))
            ' Erase and Move go through form methods instead of inline lambdas: erase has to check
            ' for an empty selection first.
            addBtn("🗑", Loc.T("EditBloccoForm_Btn_Erase"), Loc.T("EditBloccoForm_Tooltip_Erase"), AddressOf OnEraseSelected)
            addBtn("↔", Loc.T("EditBloccoForm_Btn_Move"), Loc.T("EditBloccoForm_Tooltip_Move"), AddressOf OnMoveSelected)

            addSep()

            ' ── DISEGNO ──────────────────────────────────────────────────────────────
            addSection(Loc.T("EditBloccoForm_Section_Drawing"))
            addBtn("╱", Loc.T("EditBloccoForm_Btn_Line"), Loc.T("EditBloccoForm_Tooltip_Line"), Sub() _editCanvas.ActivateCommand(New DrawLineCommand(_editCanvas)))
            addBtn("○", Loc.T("EditBloccoForm_Btn_Circle"), Loc.T("EditBloccoForm_Tooltip_Circle"), Sub() _editCanvas.ActivateCommand(New DrawCircleCommand(_editCanvas)))
            addBtn("⌒", Loc.T("EditBloccoForm_Btn_Arc"), Loc.T("EditBloccoForm_Tooltip_Arc"), Sub() _editCanvas.ActivateCommand(New DrawArcCommand(_editCanvas)))
            addBtn("⌇", Loc.T("EditBloccoForm_Btn_Polyline"), Loc.T("EditBloccoForm_Tooltip_Polyline"), Sub() _editCanvas.ActivateCommand(New DrawPolylineCommand(_editCanvas)))
            addBtn("▭", Loc.T("EditBloccoForm_Btn_Rectangle"), Loc.T("EditBloccoForm_Tooltip_Rectangle"), Sub() _editCanvas.ActivateCommand(New DrawRectangleCommand(_editCanvas)))
            addBtn("T", Loc.T("EditBloccoForm_Btn_Text"), Loc.T("EditBloccoForm_Tooltip_Text"), Sub() _editCanvas.ActivateCommand(New DrawTextCommand(_editCanvas)))
            addBtn("↔↕", Loc.T("EditBloccoForm_Btn_Dimension"), Loc.T("EditBloccoForm_Tooltip_Dimension"), Sub() _editCanvas.ActivateCommand(New DrawDimensionCommand(_editCanvas)))

            addSep()

            ' ── NAVIGAZIONE ──────────────────────────────────────────────────────────
            addSection(Loc.T("EditBloccoForm_Section_View"))
            addBtn("✋", Loc.T("EditBloccoForm_Btn_Pan"), Loc.T("EditBloccoForm_Tooltip_Pan"), Sub() _editCanvas.ActivateCommand(New PanCommand(_editCanvas)))
            addBtn("⊡", Loc.T("EditBloccoForm_Btn_ZoomWindow"), Loc.T("EditBloccoForm_Tooltip_ZoomWindow"), Sub() _editCanvas.ActivateCommand(New ZoomWindowCommand(_editCanvas)))
            ' Same action as the toolbar ⊞ button and F6.
            addBtn("⊞", Loc.T("EditBloccoForm_Btn_ZoomAll"), Loc.T("EditBloccoForm_Tooltip_ZoomAll"), Sub() _editCanvas.ZoomFit())
        End Sub

        ' ───────────────────────────────────────────────────────────────────────
        '  Gestione dati BEDIT
        ' ───────────────────────────────────────────────────────────────────────

        ''' <summary>
        ''' Carica i layer dal documento principale e le entità della BlockDefinition
        ''' (esplose ricorsivamente) nella canvas di editing.
        ''' </summary>
        Private Sub LoadBlockEntities()
            ' With no definition there is nothing to explode; the canvas stays empty and BasePoint
            ' keeps its default.
            If _blockRef.Definition Is Nothing Then Return
            ' Punto di inserimento del blocco → punto di base della canvas BEDIT
            _editCanvas.BasePoint = _blockRef.InsertionPoint

            ' Copia i layer dal documento principale così i colori by-layer si risolvono correttamente
            For Each kvp In _mainCanvas.Document.Layers
                ' Layers are created and recolored before entities are added, so by-layer colors
                ' resolve the same way as in the main drawing; layers that exist only in the main
                ' document are copied too.
                _editCanvas.Document.EnsureLayer(kvp.Key)
                _editCanvas.Document.Layers(kvp.Key).Color = kvp.Value.Color
            Next

            ' Espande ricorsivamente eventuali blocchi annidati per garantire che
            ' tutte le primitive (LINE, CIRCLE, …) siano visibili nell'editor BEDIT.
            Dim exploded = DeepExplode(_blockRef)
            ' Entities are already in world coordinates after DeepExplode, so the edit view
            ' matches how the block looks in the main drawing; each entity's own layer is ensured
            ' in case it was not in the main table.
            For Each srcEnt In exploded
                _editCanvas.Document.EnsureLayer(srcEnt.Layer)
                _editCanvas.Document.Entities.Add(srcEnt)
            Next
            ' Bumping the list version marks the entity list as changed for any code that caches
            ' by this counter; the entities were added directly to the list.
            _editCanvas.Document.EntityListVersion += 1
        End Sub

        ''' <summary>
        ''' Espande ricorsivamente un BlockReference fino a raggiungere
        ''' entità primitive (l'entity stessa non viene clonata: il chiamante
        ''' è responsabile della clonazione se necessario).
        ''' </summary>
        Private Shared Function DeepExplode(br As BlockReference) As List(Of EntityBase)
            ' A reference without a definition cannot be expanded and is returned as the only
            ' element, unchanged.
            If br.Definition Is Nothing Then Return New List(Of EntityBase) From {br}
            ' Explode applies this reference's full placement (insertion point, X/Y scale,
            ' rotation, layer, Z and mirror data) to the definition's entities.
            Dim raw = br.Definition.Explode(
                br.InsertionPoint, br.ScaleX, br.ScaleY,
                br.RotationDeg, br.Layer, br.InsertionZ, br.MirrorZ)
            Dim result As New List(Of EntityBase)
            For Each e In raw
                ' Nested references are expanded with their own placement parameters as returned
                ' by Explode, so deeper levels get their transforms applied one after another
                ' until only non-reference entities remain.
                If TypeOf e Is BlockReference Then
                    result.AddRange(DeepExplode(DirectCast(e, BlockReference)))
                Else
                    result.Add(e)
                End If
            Next
            Return result
        End Function

        ' ───────────────────────────────────────────────────────────────────────
        '  Salvataggio
        ' ───────────────────────────────────────────────────────────────────────

        ''' <summary>
        ''' Salva le entità della canvas di editing nella BlockDefinition,
        ''' applicando la trasformazione inversa (world→locale) rispetto al
        ''' gruppo di inserzione, così la definizione viene salvata in coordinate
        ''' locali e il render successivo ri-applica correttamente la trasformazione.
        ''' </summary>
        Private Sub OnSaveAndClose(sender As Object, e As EventArgs)
            ' Without a definition, nothing is written and the form stays open, because the Return
            ' skips the Close below.
            Dim def = _blockRef.Definition
            If def Is Nothing Then Return
            ' The old contents are discarded before rebuilding, so the definition ends up holding
            ' exactly the entities currently on the edit canvas.
            def.Entities.Clear()

            ' Calcola la trasformazione inversa (world → locale)
            Dim rotRad = _blockRef.RotationDeg * Math.PI / 180.0
            ' Cosine and sine of the forward rotation; InvTransformPoint uses them as the
            ' transposed matrix to rotate by the negative angle.
            Dim cosA = Math.Cos(rotRad)
            Dim sinA = Math.Sin(rotRad)
            ' A zero scale has no inverse, so a factor of 1 is used on that axis instead of
            ' dividing by zero; a scale of 2 gives 0.5 and a scale of −1 gives −1, which keeps the
            ' mirror sign for the arc handling.
            Dim sxInv = If(_blockRef.ScaleX <> 0, 1.0 / _blockRef.ScaleX, 1.0)
            Dim syInv = If(_blockRef.ScaleY <> 0, 1.0 / _blockRef.ScaleY, 1.0)

            ' Each edit entity is cloned before it is transformed, so the objects on the edit
            ' canvas are left in world coordinates while the clones go into the definition.
            For Each best In _editCanvas.Document.Entities
                Dim cloned = best.Clone()
                ' The definition's own BasePoint is added after scaling, so local coordinates are
                ' relative to it rather than to the origin.
                InverseTransformEntity(cloned, _blockRef.InsertionPoint, sxInv, syInv, cosA, sinA, def.BasePoint)
                def.Entities.Add(cloned)
            Next

            ' Both counters are bumped: the definition's for its own entity list, and the main
            ' document's so references in the main drawing are picked up as changed before the
            ' repaint.
            def.EntityListVersion += 1
            _mainCanvas.Document.EntityListVersion += 1
            _mainCanvas.InvalidateScene()
            ' Setting OK before Close is what makes OnFormClosing skip the unsaved-changes
            ' question.
            DialogResult = DialogResult.OK
            Close()
        End Sub

        ''' <summary>
        ''' Applica la trasformazione inversa (world→locale) a un'entità
        ''' clonata, modificandola in-place.
        ''' </summary>
        Private Shared Sub InverseTransformEntity(ent As EntityBase,
                                                  insertPt As PointF,
                                                  sxInv As Double, syInv As Double,
                                                  cosA As Double, sinA As Double,
                                                  basePoint As PointF)
            ' Dispatch by the entity's type tag; a type not listed here is still added to the
            ' definition, but without any coordinate change.
            Select Case ent.EntityType()
                Case "LINE"
                    With DirectCast(ent, LineEntity)
                        .StartPoint = InvTransformPoint(.StartPoint, insertPt, sxInv, syInv, cosA, sinA, basePoint)
                        .EndPoint = InvTransformPoint(.EndPoint, insertPt, sxInv, syInv, cosA, sinA, basePoint)
                    End With

                ' The center goes through the full point transform, but the radius can take only
                ' one factor. With sxInv 0.5 and syInv 2 the geometric mean is 1, so the radius is
                ' unchanged; with 0.5 and 0.25 it is about 0.354.
                Case "CIRCLE"
                    With DirectCast(ent, CircleEntity)
                        .Center = InvTransformPoint(.Center, insertPt, sxInv, syInv, cosA, sinA, basePoint)
                        ' Raggio: usa la media geometrica delle scale (approx. per cerchi)
                        Dim avgScale = Math.Sqrt(Math.Abs(sxInv * syInv))
                        .Radius = .Radius * avgScale
                    End With

                Case "ARC"
                    With DirectCast(ent, ArcEntity)
                        .Center = InvTransformPoint(.Center, insertPt, sxInv, syInv, cosA, sinA, basePoint)
                        Dim avgScale = Math.Sqrt(Math.Abs(sxInv * syInv))
                        .Radius = .Radius * avgScale
                        ' Atan2 recovers the block rotation from cos/sin in the range −180..180,
                        ' so a 270° block subtracts −90°, which is the same orientation.
                        Dim rotDeg = Math.Atan2(sinA, cosA) * 180.0 / Math.PI
                        .StartAngleDeg -= rotDeg
                        .EndAngleDeg -= rotDeg
                        ' A mirrored axis reflects the angles and reverses the sweep direction.
                        If sxInv < 0 Then
                            ' Mirroring in X reflects angles around the vertical axis and swaps
                            ' start with end to keep the sweep direction; start 0°, end 90° become
                            ' 90° and 180°.
                            Dim tmp = .StartAngleDeg
                            .StartAngleDeg = 180.0 - .EndAngleDeg
                            .EndAngleDeg = 180.0 - tmp
                        End If
                        ' Mirroring in Y negates angles and swaps the ends; start 0°, end 90°
                        ' become −90° and 0°. When both scales are negative, both reflections
                        ' apply in turn.
                        If syInv < 0 Then
                            Dim tmp = .StartAngleDeg
                            .StartAngleDeg = -.EndAngleDeg
                            .EndAngleDeg = -tmp
                        End If
                    End With

                ' Each vertex is transformed in place in the vertex list; other per-vertex data is
                ' not changed here.
                Case "LWPOLYLINE"
                    With DirectCast(ent, PolylineEntity)
                        For i = 0 To .Vertices.Count - 1
                            .Vertices(i) = InvTransformPoint(.Vertices(i), insertPt, sxInv, syInv, cosA, sinA, basePoint)
                        Next
                    End With

                Case "TEXT"
                    With DirectCast(ent, TextEntity)
                        .InsertionPoint = InvTransformPoint(.InsertionPoint, insertPt, sxInv, syInv, cosA, sinA, basePoint)
                        ' Text height is rescaled with the Y factor only, since the height is a
                        ' vertical measure; X scale is not used for text.
                        .Height = .Height * syInv
                        Dim rotDeg = Math.Atan2(sinA, cosA) * 180.0 / Math.PI
                        .RotationDeg -= rotDeg
                    End With

                ' A nested reference stored in the definition keeps its own placement, with its
                ' insertion point mapped to local coordinates and its scales and rotation folded
                ' with the inverse of the outer block's.
                Case "INSERT"
                    With DirectCast(ent, BlockReference)
                        .InsertionPoint = InvTransformPoint(.InsertionPoint, insertPt, sxInv, syInv, cosA, sinA, basePoint)
                        .ScaleX = .ScaleX * sxInv
                        .ScaleY = .ScaleY * syInv
                        Dim rotDeg = Math.Atan2(sinA, cosA) * 180.0 / Math.PI
                        .RotationDeg -= rotDeg
                    End With

                ' Only the two measured points are mapped; any other placement data on the
                ' dimension is copied from the clone unchanged.
                Case "DIMENSION"
                    With DirectCast(ent, DimensionEntity)
                        .Point1 = InvTransformPoint(.Point1, insertPt, sxInv, syInv, cosA, sinA, basePoint)
                        .Point2 = InvTransformPoint(.Point2, insertPt, sxInv, syInv, cosA, sinA, basePoint)
                    End With
            End Select
        End Sub

        ''' <summary>
        ''' Trasformazione inversa world→locale di un singolo punto.
        ''' </summary>
        Private Shared Function InvTransformPoint(p As PointF,
                                                   insertPt As PointF,
                                                   sxInv As Double, syInv As Double,
                                                   cosA As Double, sinA As Double,
                                                   basePoint As PointF) As PointF
            ' Example: insertion (10,0), rotation 90° (cos 0, sin 1), scale 2 (inverse 0.5), base
            ' (0,0); world point (10,4) gives dx 0, dy 4, then rx 4, ry 0, result (2,0). Scaling
            ' (2,0) by 2, rotating 90° and adding (10,0) gives (10,4) back.
            Dim dx = p.X - insertPt.X
            Dim dy = p.Y - insertPt.Y
            ' Rotazione inversa
            Dim rx = dx * cosA + dy * sinA
            ' Rotation by −angle, using the transpose of the forward rotation matrix; the order is
            ' translate, rotate, scale, then add the base point, the reverse of the forward
            ' placement.
            Dim ry = -dx * sinA + dy * cosA
            ' Scaling inverso più punto di base della definizione
            Return New PointF(CSng(rx * sxInv + basePoint.X), CSng(ry * syInv + basePoint.Y))
        End Function

        ' ───────────────────────────────────────────────────────────────────────
        '  Operazioni sulla selezione
        ' ───────────────────────────────────────────────────────────────────────

        Private Sub OnEraseSelected()
            ' The selection is copied into a fixed list so the erase command gets a snapshot that
            ' later selection changes do not affect.
            Dim sel As List(Of EntityBase) = _editCanvas.SelectedEntities.ToList()
            ' With nothing selected, no command is started; the user only sees a message in the
            ' status prompt.
            If sel.Count = 0 Then
                _lblPrompt.Text = Loc.T("EditBloccoForm_Status_NoSelection")
                Return
            End If
            ' Erasing goes through a command object activated on the edit canvas rather than
            ' removing the entities directly from the document here.
            _editCanvas.ActivateCommand(New EraseCommand(_editCanvas, sel))
        End Sub

        Private Sub OnMoveSelected()
            ' MoveCommand deve essere creato su _editCanvas, non sulla canvas principale.
            _editCanvas.ActivateCommand(New MoveCommand(_editCanvas))
        End Sub

        ' ───────────────────────────────────────────────────────────────────────
        '  Scorciatoie da tastiera
        ' ───────────────────────────────────────────────────────────────────────

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            ' The base call runs first so other KeyDown subscribers still see every key, including
            ' those handled below.
            MyBase.OnKeyDown(e)
            ' Ctrl combinations are checked before the plain-key table, so Ctrl+S saves while a
            ' plain S starts selection.
            If e.Control AndAlso e.KeyCode = Keys.S Then
                OnSaveAndClose(Me, EventArgs.Empty) : e.Handled = True : Return
            End If
            If e.Control AndAlso e.KeyCode = Keys.Z Then
                _editCanvas.Undo() : e.Handled = True : Return
            End If
            If e.Control AndAlso e.KeyCode = Keys.Y Then
                _editCanvas.Redo() : e.Handled = True : Return
            End If

            ' Shift is not excluded, so Shift+L still starts a line; Ctrl or Alt chords never
            ' reach these single-key shortcuts.
            If Not e.Control AndAlso Not e.Alt Then
                Select Case e.KeyCode
                    ' These keys match a case with no action, so they do nothing here and are not
                    ' marked handled.
                    Case Keys.B, Keys.F4, Keys.F5, Keys.F8
                    Case Keys.F6
                        _editCanvas.ZoomFit() : e.Handled = True
                    Case Keys.F7
                        _editCanvas.Grid.GridVisible = Not _editCanvas.Grid.GridVisible
                        _editCanvas.InvalidateScene() : e.Handled = True
                    Case Keys.F9
                        _editCanvas.Grid.SnapEnabled = Not _editCanvas.Grid.SnapEnabled : e.Handled = True
                    Case Keys.F3
                        _editCanvas.Osnap.OsnapEnabled = Not _editCanvas.Osnap.OsnapEnabled
                        _editCanvas.Invalidate() : e.Handled = True
                    Case Keys.S
                        _editCanvas.ActivateCommand(New SelectCommand(_editCanvas)) : e.Handled = True
                    Case Keys.L
                        _editCanvas.ActivateCommand(New DrawLineCommand(_editCanvas)) : e.Handled = True
                    Case Keys.C
                        _editCanvas.ActivateCommand(New DrawCircleCommand(_editCanvas)) : e.Handled = True
                    Case Keys.A
                        _editCanvas.ActivateCommand(New DrawArcCommand(_editCanvas)) : e.Handled = True
                    Case Keys.D
                        _editCanvas.ActivateCommand(New DrawDimensionCommand(_editCanvas)) : e.Handled = True
                    Case Keys.P
                        _editCanvas.ActivateCommand(New PanCommand(_editCanvas)) : e.Handled = True
                    ' Delete follows the same path as the palette Erase button, including the
                    ' status message when the selection is empty.
                    Case Keys.Delete
                        OnEraseSelected() : e.Handled = True
                End Select
            End If
        End Sub

        ' ───────────────────────────────────────────────────────────────────────
        '  Chiusura
        ' ───────────────────────────────────────────────────────────────────────

        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            ' The base call runs first, so FormClosing subscribers see the event before the
            ' confirmation below can cancel it.
            MyBase.OnFormClosing(e)
            ' The prompt appears only when the form is not closing after a save and the edit
            ' document reports changes; the null check covers a close before the canvas was built.
            If DialogResult <> DialogResult.OK AndAlso
               _editCanvas IsNot Nothing AndAlso _editCanvas.Document.IsModified Then
                ' The second button (No) is the default, so pressing Enter keeps the editor open
                ' instead of throwing the changes away.
                Dim ans = MessageBox.Show(
                    Loc.T("EditBloccoForm_Msg_UnsavedChanges") & Environment.NewLine &
                    Loc.T("EditBloccoForm_Msg_CloseWithoutApplying"),
                    Loc.T("EditBloccoForm_Title_ConfirmClose"),
                    MessageBoxButtons.YesNo,
                    MessageBoxIcon.Warning,
                    MessageBoxDefaultButton.Button2)
                ' Answering No cancels the close; Yes lets the form close and leaves the
                ' definition as it was, since nothing was written to it.
                If ans = DialogResult.No Then e.Cancel = True
            End If
        End Sub

    End Class

End Namespace
