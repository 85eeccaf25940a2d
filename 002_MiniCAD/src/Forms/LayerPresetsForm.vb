' Shows a dialog for editing the saved layer presets, working on the objects returned by cloning
' each loaded preset and writing them back only when Save is pressed. The constructor gathers
' every layer name from the document and from the presets, then builds a preset list on the left
' and an editor on the right. Selecting a list entry calls ShowPreset, which fills the name box,
' the checkbox and a grid of one row per known layer. Edits to those controls write straight into
' _current. The _loading flag is raised whenever code changes the controls, so handlers do not
' write those changes back into the presets.
Imports MiniCAD.Drawing

Namespace MiniCAD.Forms
    Friend Class LayerPresetsForm
        Inherits Form

        ''' <summary>
        ''' Wraps a preset so the ListBox can show it; ToString shows an ellipsis when the name is
        ''' blank or only whitespace.
        ''' </summary>
        Private Class PresetItem
            Public ReadOnly Preset As LayerPreset
            Public Sub New(p As LayerPreset)
                Preset = p
            End Sub
            Public Overrides Function ToString() As String
                Return If(String.IsNullOrWhiteSpace(Preset.Name), "…", Preset.Name)
            End Function
        End Class

        ''' <summary>
        ''' Working list whose order matches the ListBox items after each RefreshList, so an index
        ''' in one is the same preset in the other.
        ''' </summary>
        Private ReadOnly _presets As List(Of LayerPreset)
        ''' <summary>
        ''' Distinct layer names, compared case-insensitively with the first spelling kept; its
        ''' order sets the order of the grid rows.
        ''' </summary>
        Private ReadOnly _layerNames As New List(Of String)
        ''' <summary>
        ''' Preset shown in the editor; Nothing disables the name box, the checkbox and the grid.
        ''' </summary>
        Private _current As LayerPreset
        ''' <summary>
        ''' True while code fills controls, so SelectedIndexChanged, TextChanged, CheckedChanged and
        ''' CellValueChanged ignore changes that did not come from the user.
        ''' </summary>
        Private _loading As Boolean

        Private _list As ListBox
        Private _txtName As TextBox
        Private _chkOthersOff As CheckBox
        Private _grid As DataGridView

        Private Shared ReadOnly BgColor As Color = Color.FromArgb(40, 40, 55)
        Private Shared ReadOnly PanelColor As Color = Color.FromArgb(35, 35, 50)

        Public Sub New(doc As DrawingDocument)
            ' The dialog edits these clones rather than the objects from Load.
            _presets = LayerPresets.Load().ConvertAll(Function(p) p.Clone())

            ' Layer listesi: belge katmanları + preset'lerde geçen katmanlar
            For Each k In doc.Layers.Keys
                ' Document layers are added first, so they head the grid before names found only
                ' in presets.
                AddLayerName(k)
            Next
            For Each p In _presets
                For Each l In p.LayersOn
                    AddLayerName(l)
                Next
                For Each l In p.LayersOff
                    AddLayerName(l)
                Next
            Next

            Text = Localization.Loc.T("LayerPresets_Title")
            Size = New Size(760, 560)
            MinimumSize = New Size(620, 400)
            FormBorderStyle = FormBorderStyle.SizableToolWindow
            StartPosition = FormStartPosition.CenterParent
            BackColor = BgColor
            ForeColor = Color.White
            ' BuildUi must run before RefreshList, because RefreshList and ShowPreset use the
            ' controls that BuildUi creates.
            BuildUi()
            RefreshList()
            ' RefreshList has already chosen a selection, so this normally repeats it.
            If _presets.Count > 0 Then
                _list.SelectedIndex = 0
            Else
                ShowPreset(Nothing)
            End If
        End Sub

        Private Sub AddLayerName(n As String)
            ' Blank names are skipped and matching ignores case: if "Walls" is present, adding
            ' "walls" does nothing.
            If Not String.IsNullOrWhiteSpace(n) AndAlso Not _layerNames.Exists(Function(x) x.Equals(n, StringComparison.OrdinalIgnoreCase)) Then _layerNames.Add(n)
        End Sub

        Private Function MakeButton(text As String, width As Integer) As Button
            Dim b As New Button() With {.Text = text, .Width = width, .Height = 28,
                .BackColor = Color.FromArgb(55, 65, 80), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
            b.FlatAppearance.BorderColor = Color.FromArgb(80, 95, 120)
            Return b
        End Function

        Private Sub BuildUi()
            ' --- Sol: preset listesi ---
            Dim left As New Panel() With {.Dock = DockStyle.Left, .Width = 250, .Padding = New Padding(6), .BackColor = PanelColor}
            _list = New ListBox() With {.Dock = DockStyle.Fill, .BackColor = Color.FromArgb(45, 45, 60), .ForeColor = Color.White,
                .BorderStyle = BorderStyle.FixedSingle, .IntegralHeight = False}
            ' When nothing is selected, the ?. operator passes Nothing, which empties and disables
            ' the editor.
            AddHandler _list.SelectedIndexChanged, Sub() If Not _loading Then ShowPreset(TryCast(_list.SelectedItem, PresetItem)?.Preset)

            Dim btns As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .Height = 70, .FlowDirection = FlowDirection.LeftToRight, .Padding = New Padding(0, 6, 0, 0)}
            Dim bNew = MakeButton(Localization.Loc.T("LayerPresets_BtnNew"), 68)
            Dim bDup = MakeButton(Localization.Loc.T("LayerPresets_BtnDuplicate"), 68)
            Dim bDel = MakeButton(Localization.Loc.T("Common_Delete"), 68)
            Dim bUp = MakeButton("▲ " & Localization.Loc.T("LayerPresets_BtnUp"), 68)
            Dim bDn = MakeButton("▼ " & Localization.Loc.T("LayerPresets_BtnDown"), 68)
            AddHandler bNew.Click, AddressOf OnNew
            AddHandler bDup.Click, AddressOf OnDuplicate
            AddHandler bDel.Click, AddressOf OnDelete
            AddHandler bUp.Click, Sub() MoveCurrent(-1)
            AddHandler bDn.Click, Sub() MoveCurrent(1)
            btns.Controls.AddRange({bNew, bDup, bDel, bUp, bDn})

            ' The Fill control is added before the bottom-docked buttons, so WinForms docks the
            ' buttons first and the list takes the remaining space.
            left.Controls.Add(_list)
            left.Controls.Add(btns)

            ' --- Sağ: seçili preset düzenleyici ---
            Dim right As New Panel() With {.Dock = DockStyle.Fill, .Padding = New Padding(8)}
            Dim top As New Panel() With {.Dock = DockStyle.Top, .Height = 62}
            Dim lblName As New Label() With {.Text = Localization.Loc.T("LayerPresets_LblName"), .AutoSize = True, .Location = New Point(0, 8)}
            _txtName = New TextBox() With {.Location = New Point(60, 4), .Width = 300, .BackColor = Color.FromArgb(45, 45, 60), .ForeColor = Color.White,
                .BorderStyle = BorderStyle.FixedSingle}
            AddHandler _txtName.TextChanged, AddressOf OnNameChanged
            _chkOthersOff = New CheckBox() With {.Text = Localization.Loc.T("LayerPresets_ChkOthersOff"), .AutoSize = True, .Location = New Point(0, 36)}
            ' Writes the flag straight into the current preset; it is ignored while ShowPreset
            ' sets the box.
            AddHandler _chkOthersOff.CheckedChanged, Sub() If Not _loading AndAlso _current IsNot Nothing Then _current.OthersOff = _chkOthersOff.Checked
            Dim bAddLayer = MakeButton(Localization.Loc.T("LayerPresets_BtnAddLayer"), 140)
            bAddLayer.Location = New Point(370, 2)
            AddHandler bAddLayer.Click, AddressOf OnAddLayer
            top.Controls.AddRange({lblName, _txtName, _chkOthersOff, bAddLayer})

            _grid = New DataGridView() With {
                .Dock = DockStyle.Fill, .BackgroundColor = BgColor, .ForeColor = Color.White, .GridColor = Color.FromArgb(70, 70, 90),
                .BorderStyle = BorderStyle.None, .RowHeadersVisible = False, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
                .AllowUserToResizeRows = False, .SelectionMode = DataGridViewSelectionMode.CellSelect,
                .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing, .ColumnHeadersHeight = 26,
                .EnableHeadersVisualStyles = False, .EditMode = DataGridViewEditMode.EditOnEnter}
            _grid.RowTemplate.Height = 24
            _grid.DefaultCellStyle.BackColor = Color.FromArgb(45, 45, 60)
            _grid.DefaultCellStyle.ForeColor = Color.White
            _grid.DefaultCellStyle.SelectionBackColor = Color.FromArgb(60, 80, 125)
            _grid.DefaultCellStyle.SelectionForeColor = Color.White
            _grid.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(50, 50, 70)
            _grid.ColumnHeadersDefaultCellStyle.ForeColor = Color.LightGray
            _grid.ColumnHeadersDefaultCellStyle.SelectionBackColor = Color.FromArgb(50, 50, 70)

            Dim colName As New DataGridViewTextBoxColumn() With {.HeaderText = Localization.Loc.T("LayerPresets_ColLayer"), .ReadOnly = True,
                .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill}
            Dim colAct As New DataGridViewComboBoxColumn() With {.HeaderText = Localization.Loc.T("LayerPresets_ColAction"), .Width = 150,
                .FlatStyle = FlatStyle.Flat, .DisplayStyle = DataGridViewComboBoxDisplayStyle.ComboBox}
            ' The localized action texts are both the combo items and the values that
            ' OnActionChanged and OnCellFormatting compare cells against.
            colAct.Items.AddRange(ActionKeep, ActionOn, ActionOff)
            _grid.Columns.AddRange(colName, colAct)
            ' Committing as soon as the cell is dirty makes CellValueChanged fire right after a
            ' combo choice, instead of only when the cell loses focus.
            AddHandler _grid.CurrentCellDirtyStateChanged, Sub()
                                                               If _grid.IsCurrentCellDirty Then
                                                                   _grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
                                                               End If
                                                           End Sub
            AddHandler _grid.CellValueChanged, AddressOf OnActionChanged
            AddHandler _grid.CellFormatting, AddressOf OnCellFormatting
            ' Grid data errors, such as a cell value not found among the combo items, are
            ' swallowed instead of thrown.
            AddHandler _grid.DataError, Sub(s, e) e.ThrowException = False

            AddHandler _grid.EditingControlShowing, Sub(s, e)
                                                        ' Düzenlenirken de ComboBox'ı koyu temaya uygunlaştır.
                                                        Dim cb = TryCast(e.Control, ComboBox)
                                                        If cb IsNot Nothing Then
                                                            e.CellStyle.BackColor = Color.FromArgb(45, 45, 60)
                                                            e.CellStyle.ForeColor = Color.White
                                                        End If
                                                    End Sub

            ' Same docking rule: the grid is added before the top panel so that the top panel is
            ' docked first.
            right.Controls.Add(_grid)
            right.Controls.Add(top)

            ' --- Alt: reset + OK / İptal ---
            Dim bottom As New Panel() With {.Dock = DockStyle.Bottom, .Height = 44, .BackColor = PanelColor, .Width = ClientSize.Width}
            Dim bReset = MakeButton(Localization.Loc.T("LayerPresets_BtnReset"), 170)
            bReset.Location = New Point(6, 8)
            AddHandler bReset.Click, AddressOf OnReset
            Dim bCancel = MakeButton(Localization.Loc.T("Common_Cancel"), 100)
            ' With client width w, Cancel starts at w-106 and Save at w-214, which leaves an
            ' 8-pixel gap between them.
            bCancel.Location = New Point(ClientSize.Width - 6 - 100, 8)
            bCancel.Anchor = AnchorStyles.Top Or AnchorStyles.Right
            ' This button closes the dialog with Cancel and does not save, so the edited clones
            ' are dropped.
            bCancel.DialogResult = DialogResult.Cancel
            Dim bSave = MakeButton(Localization.Loc.T("Common_Save"), 100)
            bSave.Location = New Point(ClientSize.Width - 6 - 100 - 8 - 100, 8)
            bSave.Anchor = AnchorStyles.Top Or AnchorStyles.Right
            AddHandler bSave.Click, AddressOf OnSave
            bottom.Controls.AddRange({bReset, bSave, bCancel})
            CancelButton = bCancel

            ' Added in order fill, left, bottom, so the bottom bar is docked first across the full
            ' width, then the left panel, and the right panel fills the rest.
            Controls.Add(right)
            Controls.Add(left)
            Controls.Add(bottom)
        End Sub

        ''' <summary>
        ''' Looked up on every access, so all comparisons use the text for the current language.
        ''' </summary>
        Private Shared ReadOnly Property ActionKeep As String
            Get
                Return Localization.Loc.T("LayerPresets_ActKeep")
            End Get
        End Property
        Private Shared ReadOnly Property ActionOn As String
            Get
                Return Localization.Loc.T("LayerPresets_ActOn")
            End Get
        End Property
        Private Shared ReadOnly Property ActionOff As String
            Get
                Return Localization.Loc.T("LayerPresets_ActOff")
            End Get
        End Property

        ''' <summary>
        ''' Rebuilds the items while _loading is set, so clearing and adding items does not call
        ''' ShowPreset. It then selects selectPreset, otherwise _current, otherwise the first
        ''' preset; with an empty list it calls ShowPreset(Nothing).
        ''' </summary>
        Private Sub RefreshList(Optional selectPreset As LayerPreset = Nothing)
            _loading = True
            _list.Items.Clear()
            For Each p In _presets
                _list.Items.Add(New PresetItem(p))
            Next
            _loading = False
            Dim target = If(selectPreset, _current)
            Dim idx = If(target Is Nothing, -1, _presets.IndexOf(target))
            If idx >= 0 Then
                _list.SelectedIndex = idx
            ElseIf _presets.Count > 0 Then
                _list.SelectedIndex = 0
            Else
                ShowPreset(Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Sets _current and refills every editor control under _loading. Each grid row shows On if
        ''' the layer is in LayersOn, else Off if it is in LayersOff, else Keep, so On wins when a
        ''' name is in both lists.
        ''' </summary>
        Private Sub ShowPreset(p As LayerPreset)
            _current = p
            _loading = True
            _txtName.Text = If(p?.Name, "")
            _chkOthersOff.Checked = (p IsNot Nothing AndAlso p.OthersOff)
            _txtName.Enabled = (p IsNot Nothing)
            _chkOthersOff.Enabled = (p IsNot Nothing)
            _grid.Enabled = (p IsNot Nothing)
            ' Rows are cleared even when p is Nothing, so the grid never shows a stale preset.
            _grid.Rows.Clear()
            If p IsNot Nothing Then
                For Each ln In _layerNames
                    Dim act = ActionKeep
                    If p.LayersOn.Exists(Function(x) x.Equals(ln, StringComparison.OrdinalIgnoreCase)) Then
                        act = ActionOn
                    ElseIf p.LayersOff.Exists(Function(x) x.Equals(ln, StringComparison.OrdinalIgnoreCase)) Then
                        act = ActionOff
                    End If
                    _grid.Rows.Add(ln, act)
                Next
            End If
            _loading = False
        End Sub

        ''' <summary>
        ''' Replacing the list item forces the ListBox to redraw the new name. Selecting the index
        ''' again restores a selection the replacement may clear, and _loading keeps that from
        ''' reloading the editor and overwriting the text being typed.
        ''' </summary>
        Private Sub OnNameChanged(sender As Object, e As EventArgs)
            If _loading OrElse _current Is Nothing Then Return
            _current.Name = _txtName.Text
            Dim idx = _list.SelectedIndex
            If idx >= 0 Then
                _loading = True
                _list.Items(idx) = New PresetItem(_current)
                _list.SelectedIndex = idx
                _loading = False
            End If
        End Sub

        ''' <summary>
        ''' Only column 1 edits count. The layer is removed from both lists in any letter case and
        ''' then added to at most one, so a later edit never leaves it in both; Keep leaves it in
        ''' neither.
        ''' </summary>
        Private Sub OnActionChanged(sender As Object, e As DataGridViewCellEventArgs)
            If _loading OrElse _current Is Nothing OrElse e.RowIndex < 0 OrElse e.ColumnIndex <> 1 Then Return
            Dim ln = CStr(_grid.Rows(e.RowIndex).Cells(0).Value)
            Dim act As String = CStr(_grid.Rows(e.RowIndex).Cells(1).Value)
            _current.LayersOn.RemoveAll(Function(x) x.Equals(ln, StringComparison.OrdinalIgnoreCase))
            _current.LayersOff.RemoveAll(Function(x) x.Equals(ln, StringComparison.OrdinalIgnoreCase))
            If act = ActionOn Then
                _current.LayersOn.Add(ln)
            ElseIf act = ActionOff Then
                _current.LayersOff.Add(ln)
            End If
            ' Renk yeniden çizilsin.
            _grid.InvalidateRow(e.RowIndex)
        End Sub

        ''' <summary>
        ''' Colours only the action column, by comparing the cell text with the localized action
        ''' strings; any other value is shown grey.
        ''' </summary>
        Private Sub OnCellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
            ' AÇIK yeşil / KAPALI kırmızımsı; KORU gri.
            If e.ColumnIndex = 1 AndAlso e.RowIndex >= 0 Then
                Dim v As String = TryCast(e.Value, String)
                If v = ActionOn Then
                    e.CellStyle.ForeColor = Color.LightGreen
                ElseIf v = ActionOff Then
                    e.CellStyle.ForeColor = Color.FromArgb(255, 130, 130)
                Else
                    e.CellStyle.ForeColor = Color.Gray
                End If
            End If
        End Sub

        ''' <summary>
        ''' The new preset is appended and selected, and its name text is selected, so typing
        ''' replaces the default name.
        ''' </summary>
        Private Sub OnNew(sender As Object, e As EventArgs)
            Dim p As New LayerPreset() With {.Name = Localization.Loc.T("LayerPresets_NewName")}
            _presets.Add(p)
            RefreshList(p)
            _txtName.Focus()
            _txtName.SelectAll()
        End Sub

        ''' <summary>
        ''' The copy is placed right after the original and gets a suffix: "Plan" becomes "Plan
        ''' (2)", and duplicating that copy gives "Plan (2) (2)".
        ''' </summary>
        Private Sub OnDuplicate(sender As Object, e As EventArgs)
            If _current Is Nothing Then Return
            Dim copy = _current.Clone()
            copy.Name = _current.Name & " (2)"
            _presets.Insert(_presets.IndexOf(_current) + 1, copy)
            RefreshList(copy)
        End Sub

        ''' <summary>
        ''' After confirmation, selection moves to the preset now at the same index, or to the last
        ''' one. Example: with three presets, deleting index 2 leaves two, and Min(2, 1) selects
        ''' index 1.
        ''' </summary>
        Private Sub OnDelete(sender As Object, e As EventArgs)
            If _current Is Nothing Then Return
            If MessageBox.Show(Me, Localization.Loc.T("LayerPresets_ConfirmDelete", _current.Name), Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
            Dim idx = _presets.IndexOf(_current)
            _presets.Remove(_current)
            ' Cleared so that RefreshList never falls back to the removed preset.
            _current = Nothing
            RefreshList(If(_presets.Count = 0, Nothing, _presets(Math.Min(idx, _presets.Count - 1))))
        End Sub

        ''' <summary>
        ''' Moves the current preset one place up (-1) or down (+1). A move past either end, such as
        ''' index 0 with delta -1 (t = -1), does nothing.
        ''' </summary>
        Private Sub MoveCurrent(delta As Integer)
            If _current Is Nothing Then Return
            Dim idx = _presets.IndexOf(_current)
            Dim t = idx + delta
            If t < 0 OrElse t >= _presets.Count Then Return
            _presets.RemoveAt(idx)
            _presets.Insert(t, _current)
            RefreshList(_current)
        End Sub

        ''' <summary>
        ''' InputBox returns an empty string on cancel, which the blank check ignores. The trimmed
        ''' name goes through the case-insensitive duplicate check, and the grid is rebuilt for the
        ''' current preset.
        ''' </summary>
        Private Sub OnAddLayer(sender As Object, e As EventArgs)
            Dim ln = InputBox(Localization.Loc.T("LayerPresets_AddLayerPrompt"), Text)
            If Not String.IsNullOrWhiteSpace(ln) Then
                AddLayerName(ln.Trim())
                ' Grid'i yeni ismi kapsayacak şekilde yeniden kur.
                ShowPreset(_current)
            End If
        End Sub

        ''' <summary>
        ''' Replaces the working list with the defaults after confirmation; nothing is saved until
        ''' Save. Existing layer names stay in the list, and names used by the defaults are added.
        ''' </summary>
        Private Sub OnReset(sender As Object, e As EventArgs)
            If MessageBox.Show(Me, Localization.Loc.T("LayerPresets_ConfirmReset"), Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
            _presets.Clear()
            _presets.AddRange(LayerPresets.Defaults())
            ' Varsayılan isimler layerNames listesinde olmayabilir → tekrar ekle.
            For Each p In _presets
                For Each l In p.LayersOn
                    AddLayerName(l)
                Next
                For Each l In p.LayersOff
                    AddLayerName(l)
                Next
            Next
            ' Cleared so that RefreshList selects the first default instead of a preset that is no
            ' longer in the list.
            _current = Nothing
            RefreshList()
        End Sub

        Private Sub OnSave(sender As Object, e As EventArgs)
            ' Ends any open cell edit so that its commit and CellValueChanged can record the
            ' pending action before the list is saved.
            _grid.EndEdit()
            For Each p In _presets
                ' Names are trimmed before saving; a name left empty becomes the default
                ' new-preset name.
                p.Name = p.Name.Trim()
                If p.Name = "" Then p.Name = Localization.Loc.T("LayerPresets_NewName")
            Next
            LayerPresets.Save(_presets)
            ' Setting DialogResult to OK lets the caller tell a save from a cancel.
            DialogResult = DialogResult.OK
            Close()
        End Sub

    End Class
End Namespace
