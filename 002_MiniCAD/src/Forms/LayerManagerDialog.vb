' Shows a document's layers in a grid with a visibility checkbox, a colour swatch and a name on
' each row, and writes edits straight onto the LayerInfo object held in each row's Tag.
' RefreshGrid builds the rows from the document's Layers collection. A checkbox click is committed
' at once, so the CellValueChanged handler can copy it into IsVisible. The preset and
' all-on/all-off buttons set both the cells and the layers themselves while that handler is
' detached. Double-clicking the colour cell opens a colour picker, and adding a layer goes through
' the document and then rebuilds the grid.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports MiniCAD.Localization

Namespace MiniCAD.Forms
    Friend Class LayerManagerDialog

        ''' <summary>
        ''' Source of the rows. The LayerInfo objects read from its Layers are changed in place, so
        ''' edits take effect immediately and closing the dialog only returns OK.
        ''' </summary>
        Private _doc As Drawing.DrawingDocument

        ' ── Preset layer definitions ─────────────────────────────────────────────────
        Private Shared ReadOnly LayersElettrico() As String = {"Elettrico"}
        ''' <summary>
        ''' Together with LayersElettrico, these names are matched case-insensitively against layer
        ''' names by ApplyImpianti. A layer listed in neither array keeps its current visibility
        ''' when a preset is applied.
        ''' </summary>
        Private Shared ReadOnly LayersIdraulicoGas() As String = {"Idraulico", "Gas"}

        ''' <summary>
        ''' Tutti turns on both the Elettrico group and the IdraulicoGas group.
        ''' </summary>
        Private Enum ImpiSets
            Elettrico = 0
            IdraulicoGas = 1
            Tutti = 2
        End Enum

        ''' <summary>
        ''' Builds every control in code, attaches the handlers and fills the grid last. RefreshGrid
        ''' detaches and then re-attaches OnCellChanged, which leaves exactly one subscription
        ''' because the handler was already added above.
        ''' </summary>
        Public Sub New(doc As Drawing.DrawingDocument)
            _doc = doc
            Text = Loc.T("MainForm_Dialog_LayerManagerTitle")
            Size = New Size(480, 553)
            MinimumSize = New Size(380, 300)
            FormBorderStyle = FormBorderStyle.SizableToolWindow
            StartPosition = FormStartPosition.CenterParent
            BackColor = Color.FromArgb(40, 40, 55)
            ForeColor = Color.White

            ' ── Grid ───────────────────────────────────────────────────────────────
            _grid = New DataGridView With {
                .Dock = DockStyle.Fill,
                .BackgroundColor = Color.FromArgb(40, 40, 55),
                .ForeColor = Color.White,
                .GridColor = Color.FromArgb(70, 70, 90),
                .BorderStyle = BorderStyle.None,
                .RowHeadersVisible = False,
                .AllowUserToAddRows = False,
                .AllowUserToDeleteRows = False,
                .AllowUserToResizeRows = False,
                .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing,
                .ColumnHeadersHeight = 26,
                .EnableHeadersVisualStyles = False
            }
            _grid.RowTemplate.Height = 24
            ' Dark grid colors
            _grid.DefaultCellStyle.BackColor = Color.FromArgb(45, 45, 60)
            _grid.DefaultCellStyle.ForeColor = Color.White
            _grid.DefaultCellStyle.SelectionBackColor = Color.FromArgb(60, 80, 125)
            _grid.DefaultCellStyle.SelectionForeColor = Color.White
            _grid.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(50, 50, 70)
            _grid.ColumnHeadersDefaultCellStyle.ForeColor = Color.LightGray
            ' Gives header cells the same background when selected, so clicking a header shows no
            ' highlight.
            _grid.ColumnHeadersDefaultCellStyle.SelectionBackColor = Color.FromArgb(50, 50, 70)

            ' ── Columns ───────────────────────────────────────────────────────────
            Dim colVisible = New DataGridViewCheckBoxColumn With {
                .HeaderText = Loc.T("MainForm_LayerMgr_ColVisible"),
                .Width = 68,
                .Resizable = DataGridViewTriState.False
            }
            ' Read-only with empty text; what the user sees comes from ApplyColorStyle and
            ' OnCellPainting.
            Dim colColor = New DataGridViewTextBoxColumn With {
                .HeaderText = Loc.T("MainForm_LayerMgr_ColColor"),
                .Width = 70,
                .ReadOnly = True,
                .Resizable = DataGridViewTriState.False
            }
            Dim colName = New DataGridViewTextBoxColumn With {
                .HeaderText = Loc.T("MainForm_LayerMgr_ColName"),
                .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill,
                .ReadOnly = True
            }
            ' The handlers test column indexes by number (0 visibility, 1 colour), so this order
            ' must not change.
            _grid.Columns.AddRange(colVisible, colColor, colName)

            ' ── Event wiring ──────────────────────────────────────────────────────
            AddHandler _grid.CurrentCellDirtyStateChanged, AddressOf OnDirtyState
            AddHandler _grid.CellValueChanged, AddressOf OnCellChanged
            AddHandler _grid.CellDoubleClick, AddressOf OnCellDoubleClick
            AddHandler _grid.CellPainting, AddressOf OnCellPainting

            ' ── Bottom panel ─────────────────────────────────────────────────────
            Dim panel As New Panel With {
                .Dock = DockStyle.Bottom,
                .Height = 84,
                .BackColor = Color.FromArgb(35, 35, 50)
            }

            ' Row 1: impianti preset buttons
            Dim btnElettrico As New Button With {
                .Text = Loc.T("MainForm_LayerMgr_BtnElectrical"),
                .Location = New Point(5, 8), .Width = 138, .Height = 28
            }
            Dim btnIdraulicoGas As New Button With {
                .Text = Loc.T("MainForm_LayerMgr_BtnHydraulicGas"),
                .Location = New Point(150, 8), .Width = 150, .Height = 28
            }
            Dim btnTutti As New Button With {
                .Text = Loc.T("MainForm_LayerMgr_BtnAllSystems"),
                .Location = New Point(ClientSize.Width - 5 - 157, 8),
                .Width = 157, .Height = 28
            }

            ' Row 2: utility buttons
            Dim btnAllOn As New Button With {
                .Text = Loc.T("MainForm_LayerMgr_BtnAllOn"),
                .Location = New Point(5, 46), .Width = 100, .Height = 28
            }
            Dim btnAllOff As New Button With {
                .Text = Loc.T("MainForm_LayerMgr_BtnAllOff"),
                .Location = New Point(112, 46), .Width = 100, .Height = 28
            }
            Dim btnAdd As New Button With {
                .Text = Loc.T("MainForm_LayerMgr_BtnNewLayer"),
                .Location = New Point(220, 46), .Width = 100, .Height = 28
            }
            ' DialogResult OK closes a modally shown dialog, and AcceptButton below makes Enter
            ' press this button.
            Dim btnClose As New Button With {
                .Text = Loc.T("Common_Close"),
                .Location = New Point(ClientSize.Width - 5 - 100, 46),
                .Width = 100, .Height = 28,
                .DialogResult = DialogResult.OK
            }

            ' Applies a shared flat dark look to every button; the three preset buttons then get
            ' their own tints.
            For Each b In {btnElettrico, btnIdraulicoGas, btnTutti,
                           btnAllOn, btnAllOff, btnAdd, btnClose}
                b.BackColor = Color.FromArgb(55, 65, 80)
                b.ForeColor = Color.White
                b.FlatStyle = FlatStyle.Flat
                b.FlatAppearance.BorderColor = Color.FromArgb(80, 95, 120)
            Next
            ' Slightly differentiated colors for impianti buttons
            btnElettrico.BackColor = Color.FromArgb(50, 65, 90)
            btnIdraulicoGas.BackColor = Color.FromArgb(40, 70, 70)
            btnTutti.BackColor = Color.FromArgb(55, 70, 55)

            AddHandler btnElettrico.Click, Sub(s, ev) ApplyImpianti(ImpiSets.Elettrico)
            AddHandler btnIdraulicoGas.Click, Sub(s, ev) ApplyImpianti(ImpiSets.IdraulicoGas)
            AddHandler btnTutti.Click, Sub(s, ev) ApplyImpianti(ImpiSets.Tutti)
            AddHandler btnAllOn.Click, Sub(s, ev) SetAllVisible(True)
            AddHandler btnAllOff.Click, Sub(s, ev) SetAllVisible(False)
            AddHandler btnAdd.Click, AddressOf AddLayer
            AcceptButton = btnClose

            panel.Controls.AddRange({btnElettrico, btnIdraulicoGas, btnTutti,
                                     btnAllOn, btnAllOff, btnAdd, btnClose})
            Controls.Add(_grid)
            Controls.Add(panel)

            ' Filled last so the columns and the handlers already exist when the rows are added.
            RefreshGrid()
        End Sub

        ' ── Data ─────────────────────────────────────────────────────────────────────

        Private Sub RefreshGrid()
            ' Temporarily unsubscribe to avoid firing during population
            RemoveHandler _grid.CellValueChanged, AddressOf OnCellChanged
            ' The rows are cleared and re-added with OnCellChanged detached, so filling the
            ' checkbox column writes nothing back to the layers.
            _grid.Rows.Clear()
            For Each kvp In _doc.Layers
                Dim info = kvp.Value
                ' The values follow the column order: the visible flag, empty colour text and the
                ' name. The index returned by Add is then used to tag the row with its LayerInfo,
                ' which every other handler reads back.
                Dim rowIdx = _grid.Rows.Add(info.IsVisible, String.Empty, info.Name)
                _grid.Rows(rowIdx).Tag = info
                ApplyColorStyle(_grid.Rows(rowIdx), info.Color)
            Next
            AddHandler _grid.CellValueChanged, AddressOf OnCellChanged
        End Sub

        ''' <summary>
        ''' Setting the selection colour as well keeps the layer colour around the swatch on the
        ''' selected row, because OnCellPainting paints the cell background using these styles.
        ''' </summary>
        Private Shared Sub ApplyColorStyle(row As DataGridViewRow, c As Color)
            row.Cells(1).Style.BackColor = c
            row.Cells(1).Style.SelectionBackColor = c
        End Sub

        ' ── Visibility checkbox ───────────────────────────────────────────────────────

        Private Sub OnDirtyState(sender As Object, e As EventArgs)
            ' Only a dirty cell is committed, which pushes the pending checkbox value so
            ' OnCellChanged runs immediately.
            If _grid.IsCurrentCellDirty Then
                _grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
            End If
        End Sub

        Private Sub OnCellChanged(sender As Object, e As DataGridViewCellEventArgs)
            ' Only the visibility column is handled; row index -1 (the header) is ignored.
            If e.ColumnIndex <> 0 OrElse e.RowIndex < 0 Then Return
            Dim info = TryCast(_grid.Rows(e.RowIndex).Tag, Drawing.LayerInfo)
            If info IsNot Nothing Then
                ' CBool turns the committed cell value into the layer's flag.
                info.IsVisible = CBool(_grid.Rows(e.RowIndex).Cells(0).Value)
            End If
        End Sub

        ' ── Color picker ─────────────────────────────────────────────────────────────

        Private Sub OnCellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
            ' Reacts only to double-clicks on the colour column of a data row.
            If e.ColumnIndex <> 1 OrElse e.RowIndex < 0 Then Return
            Dim info = TryCast(_grid.Rows(e.RowIndex).Tag, Drawing.LayerInfo)
            If info Is Nothing Then Return

            ' The dialog opens on the layer's current colour, and Using disposes it afterwards; a
            ' Cancel leaves the layer untouched.
            Using dlg As New ColorDialog With {.Color = info.Color, .FullOpen = True}
                If dlg.ShowDialog(Me) = DialogResult.OK Then
                    info.Color = dlg.Color
                    ' The layer, the cell style and the painted swatch are all updated together,
                    ' and the row is invalidated so the new colour shows at once.
                    ApplyColorStyle(_grid.Rows(e.RowIndex), dlg.Color)
                    _grid.InvalidateRow(e.RowIndex)
                End If
            End Using
        End Sub

        Private Sub OnCellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs)
            If e.ColumnIndex <> 1 OrElse e.RowIndex < 0 Then Return
            ' Only the background and border are painted; the swatch is then drawn by hand.
            ' Inflate(-5,-4) turns a 70x24 cell into a 60x16 swatch. Setting Handled stops the
            ' default painting from drawing over it.
            e.Paint(e.ClipBounds, DataGridViewPaintParts.Background Or DataGridViewPaintParts.Border)
            Dim info = TryCast(_grid.Rows(e.RowIndex).Tag, Drawing.LayerInfo)
            If info IsNot Nothing Then
                Dim r = e.CellBounds
                r.Inflate(-5, -4)
                Using b As New SolidBrush(info.Color)
                    e.Graphics.FillRectangle(b, r)
                End Using
                ' Pens.Gray is a shared system pen, so it is not disposed.
                e.Graphics.DrawRectangle(Pens.Gray, r)
            End If
            e.Handled = True
        End Sub

        ' ── Impianti preset apply ─────────────────────────────────────────────────────

        Private Sub ApplyImpianti(preset As ImpiSets)
            ' For example, Elettrico sets showElettrico to True and showIdraulicoGas to False, so
            ' "Gas" is hidden, "Elettrico" is shown and unrelated layers are left unchanged.
            Dim showElettrico = (preset = ImpiSets.Elettrico OrElse preset = ImpiSets.Tutti)
            Dim showIdraulicoGas = (preset = ImpiSets.IdraulicoGas OrElse preset = ImpiSets.Tutti)

            ' With the handler detached, setting the cell below does not call OnCellChanged, so
            ' the layer is updated directly instead.
            RemoveHandler _grid.CellValueChanged, AddressOf OnCellChanged
            For Each row As DataGridViewRow In _grid.Rows
                Dim info = TryCast(row.Tag, Drawing.LayerInfo)
                If info IsNot Nothing Then
                    Dim doSet As Boolean
                    ' The match is ordinal and ignores case, so a layer named "gas" counts as part
                    ' of the IdraulicoGas group.
                    Dim isEletto = LayersElettrico.Any(Function(n) n.Equals(info.Name, StringComparison.OrdinalIgnoreCase))
                    Dim isIdGas = LayersIdraulicoGas.Any(Function(n) n.Equals(info.Name, StringComparison.OrdinalIgnoreCase))
                    If isEletto Then
                        doSet = showElettrico
                    ElseIf isIdGas Then
                        doSet = showIdraulicoGas
                    Else
                        ' A layer in neither group is rewritten with its existing value, so it
                        ' stays as it was.
                        doSet = info.IsVisible
                    End If
                    info.IsVisible = doSet
                    row.Cells(0).Value = doSet
                End If
            Next
            AddHandler _grid.CellValueChanged, AddressOf OnCellChanged
            ' The grid is repainted so the updated checkboxes appear.
            _grid.Invalidate()
        End Sub

        ' ── Bulk show/hide all ────────────────────────────────────────────────────────

        Private Sub SetAllVisible(visible As Boolean)
            ' Same pattern as ApplyImpianti: the cell and the layer are set directly while
            ' OnCellChanged is detached. Every row's cell is set even when its Tag holds no
            ' LayerInfo.
            RemoveHandler _grid.CellValueChanged, AddressOf OnCellChanged
            For Each row As DataGridViewRow In _grid.Rows
                row.Cells(0).Value = visible
                Dim info = TryCast(row.Tag, Drawing.LayerInfo)
                If info IsNot Nothing Then info.IsVisible = visible
            Next
            AddHandler _grid.CellValueChanged, AddressOf OnCellChanged
        End Sub

        ' ── Add layer ────────────────────────────────────────────────────────────────

        Private Sub AddLayer(sender As Object, e As EventArgs)
            Dim layerName = InputBox(Loc.T("MainForm_LayerMgr_NewLayerPrompt"), Loc.T("MainForm_LayerMgr_NewLayerTitle"), Loc.T("MainForm_LayerMgr_NewLayerDefaultName"))
            ' Empty or whitespace-only input adds nothing. Any other name is passed to the
            ' document as typed, without trimming.
            If Not String.IsNullOrWhiteSpace(layerName) Then
                _doc.AddLayer(layerName)
                ' The rows are a snapshot of the document's layers, so the grid is rebuilt to show
                ' the new layer.
                RefreshGrid()
            End If
        End Sub

    End Class

End Namespace
