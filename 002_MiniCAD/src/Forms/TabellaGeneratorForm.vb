' Builds a modal dialog that turns a list of items into table rows grouped by locale. The user
' picks which rows to include, which columns to show, a row height and a text height. On load,
' BuildFlatRows groups and sorts the items into _flatRows, LoadPresets reads saved column and
' height presets, and BuildUI creates the controls and fills the grid from that state. Grid
' checkboxes write straight into the TabellaRowData objects stored in each row's Tag. When the
' dialog closes with OK, OnFormClosing copies the chosen rows, columns and heights into the public
' output properties.
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml
Imports MiniCAD.Localization

Namespace MiniCAD.Forms
    Friend Class TabellaGeneratorForm
        Inherits Form

        ' ── Output ──────────────────────────────────────────────────────────────
        Public Property OutputRows As List(Of TabellaRowData)
        ''' <summary>
        ''' Set only when the dialog closes with OK: the included rows with locale headers kept only
        ''' where items follow, and the column definitions whose Visible flag is set.
        ''' </summary>
        Public Property OutputColumns As List(Of TabellaColumnDef)
        ''' <summary>
        ''' Defaults match the initial values of the row-height and text-height spinners;
        ''' OnFormClosing overwrites both with the spinner values when the result is OK.
        ''' </summary>
        Public Property RowHeightWorld As Double = 50
        Public Property TextHeightWorld As Double = 7

        ' ── Internal state ───────────────────────────────────────────────────────
        Private _flatRows As New List(Of TabellaRowData)
        ''' <summary>
        ''' Per-form copies of _allColDefs, in the same order as the checked list items and the grid
        ''' data columns, so a list index maps straight to a column definition.
        ''' </summary>
        Private _columns As New List(Of TabellaColumnDef)
        ''' <summary>
        ''' In-memory presets; the combo box items are rebuilt from this list in the same order, so
        ''' combo indices and list indices match.
        ''' </summary>
        Private _presets As New List(Of TabellaPresetData)
        ''' <summary>
        ''' Per-user preset file under the application data folder; every save goes here, while
        ''' loading can fall back to the older file next to the executable.
        ''' </summary>
        Private ReadOnly _presetsFile As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "MiniCAD", "tabellapresets.xml")

        ' ── UI ────────────────────────────────────────────────────────────────────
        Private _grid As DataGridView
        Private _colList As CheckedListBox
        Private _cboPreset As ComboBox
        Private _nudRowH As NumericUpDown
        Private _nudTxtH As NumericUpDown
        ''' <summary>
        ''' Shared by every header-row cell through OnCellFormatting and disposed when the form is
        ''' disposed.
        ''' </summary>
        Private ReadOnly _localeHdrFont As New Font("Segoe UI", 8.5F, FontStyle.Bold)

        ''' <summary>
        ''' Master column catalogue. Because it is Shared, each header text is resolved through
        ''' Loc.T only once, when the type is first initialised, and all later instances reuse it.
        ''' The Id values are the keys for grid column names, preset attributes and GetColValue.
        ''' </summary>
        Private Shared ReadOnly _allColDefs As TabellaColumnDef() = New TabellaColumnDef() {
            New TabellaColumnDef With {.Id = "pos", .Header = Loc.T("TabellaGeneratorForm_Col_Pos"), .WidthRatio = 0.07F, .Visible = True},
            New TabellaColumnDef With {.Id = "qty", .Header = Loc.T("TabellaGeneratorForm_Col_Qty"), .WidthRatio = 0.05F, .Visible = True},
            New TabellaColumnDef With {.Id = "mod", .Header = Loc.T("TabellaGeneratorForm_Col_Modello"), .WidthRatio = 0.12F, .Visible = True},
            New TabellaColumnDef With {.Id = "desc", .Header = Loc.T("TabellaGeneratorForm_Col_Descrizione"), .WidthRatio = 0.20F, .Visible = True},
            New TabellaColumnDef With {.Id = "dbit", .Header = Loc.T("TabellaGeneratorForm_Col_DescrizioneIt"), .WidthRatio = 0.20F, .Visible = False},
            New TabellaColumnDef With {.Id = "kwg", .Header = Loc.T("TabellaGeneratorForm_Col_KWGas"), .WidthRatio = 0.08F, .Visible = False},
            New TabellaColumnDef With {.Id = "kww", .Header = Loc.T("TabellaGeneratorForm_Col_KWatt"), .WidthRatio = 0.08F, .Visible = True},
            New TabellaColumnDef With {.Id = "diml", .Header = Loc.T("TabellaGeneratorForm_Col_DimL"), .WidthRatio = 0.08F, .Visible = False},
            New TabellaColumnDef With {.Id = "dimp", .Header = Loc.T("TabellaGeneratorForm_Col_DimP"), .WidthRatio = 0.09F, .Visible = True},
            New TabellaColumnDef With {.Id = "dimh", .Header = Loc.T("TabellaGeneratorForm_Col_DimH"), .WidthRatio = 0.09F, .Visible = True},
            New TabellaColumnDef With {.Id = "peso", .Header = Loc.T("TabellaGeneratorForm_Col_Peso"), .WidthRatio = 0.08F, .Visible = False}
        }

        ''' <summary>
        ''' Colours for locale header rows, applied per cell in OnCellFormatting.
        ''' </summary>
        Private Shared ReadOnly LocaleHdrBack As Color = Color.FromArgb(20, 90, 110)
        Private Shared ReadOnly LocaleHdrFore As Color = Color.Cyan

        Public Sub New(items As List(Of TabellaItemInfo))
            MyBase.New()
            For Each def In _allColDefs
                ' Copies each definition so that toggling visibility changes only this form's
                ' columns and never the Shared catalogue.
                _columns.Add(New TabellaColumnDef With {.Id = def.Id, .Header = def.Header, .WidthRatio = def.WidthRatio, .Visible = def.Visible})
            Next
            ' Rows and presets must exist before BuildUI, because BuildUI fills the grid and the
            ' preset combo from _flatRows and _presets.
            BuildFlatRows(items)
            LoadPresets()
            BuildUI()
            AddHandler Me.Disposed, Sub(s, ev) _localeHdrFont.Dispose()
        End Sub

        ' ── Build flat row list: LocaleHeader + its direct items ─────────────────
        Private Sub BuildFlatRows(items As List(Of TabellaItemInfo))
            _flatRows.Clear()
            Dim localeOrder As New List(Of String)
            For Each it In items
                If Not it.IsLocale Then
                    Dim key = If(String.IsNullOrEmpty(it.LocaleName), "Orfani", it.LocaleName)
                    If key <> "Orfani" AndAlso Not localeOrder.Contains(key) Then localeOrder.Add(key)
                End If
            Next
            ' Added after the loop so the group of items without a locale always comes last.
            localeOrder.Add("Orfani")

            For Each localeName In localeOrder
                Dim grp As New List(Of TabellaItemInfo)
                For Each it In items
                    If Not it.IsLocale Then
                        If (If(String.IsNullOrEmpty(it.LocaleName), "Orfani", it.LocaleName)) = localeName Then
                            grp.Add(it)
                        End If
                    End If
                Next
                If grp.Count = 0 Then Continue For
                ' Sorts by the number found in the position text. OrderBy is stable, so items with
                ' the same key, or with no digits, keep their input order.
                grp = grp.OrderBy(Function(it) PositionSortKey(it.Posizione)).ToList()

                ' Header rows carry only a display name, stored in Modello so it shows in the
                ' model column. Include is set but ignored for headers.
                _flatRows.Add(New TabellaRowData With {
                    .IsLocaleHeader = True,
                    .Include = True,
                    .Modello = If(localeName = "Orfani", Loc.T("TabellaGeneratorForm_LocaleOrfani"), localeName)
                })
                For Each it In grp
                    _flatRows.Add(New TabellaRowData With {
                        .IsLocaleHeader = False,
                        .Include = True,
                        .Posizione = it.Posizione,
                        .Qty = 1,
                        .Modello = it.Modello,
                        .Descrizione = it.Descrizione,
                        .DbItaliano = it.DbItaliano,
                        .KWGas = it.KWGas,
                        .KWatt = it.KWatt,
                        .DimL = it.DimL,
                        .DimH = it.DimH,
                        .DimP = it.DimP,
                        .Peso = it.Peso
                    })
                Next
            Next
        End Sub

        ''' <summary>
        ''' Concatenates every digit in the text and parses the result, so "P12a" gives 12 and
        ''' "1-03" gives 103. Empty text, text with no digits, or a digit run too long for an
        ''' Integer returns Integer.MaxValue, which sorts those items after all numbered ones.
        ''' </summary>
        Private Shared Function PositionSortKey(pos As String) As Integer
            If String.IsNullOrEmpty(pos) Then Return Integer.MaxValue
            Dim digits As New System.Text.StringBuilder()
            For Each ch In pos
                If Char.IsDigit(ch) Then digits.Append(ch)
            Next
            Dim num As Integer
            If digits.Length > 0 AndAlso Integer.TryParse(digits.ToString(), num) Then Return num
            Return Integer.MaxValue
        End Function

        ' ── Build all UI controls programmatically ───────────────────────────────
        Private Sub BuildUI()
            Text = Loc.T("TabellaGeneratorForm_Title")
            Size = New Size(960, 640)
            MinimumSize = New Size(700, 480)
            StartPosition = FormStartPosition.CenterParent
            BackColor = Color.FromArgb(40, 40, 55)
            ForeColor = Color.White

            ' ── Grid ───────────────────────────────────────────────────────────
            _grid = New DataGridView With {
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
                .EnableHeadersVisualStyles = False,
                .ScrollBars = ScrollBars.Both
            }
            _grid.RowTemplate.Height = 22
            _grid.DefaultCellStyle.BackColor = Color.FromArgb(45, 45, 60)
            _grid.DefaultCellStyle.ForeColor = Color.White
            _grid.DefaultCellStyle.SelectionBackColor = Color.FromArgb(60, 80, 125)
            _grid.DefaultCellStyle.SelectionForeColor = Color.White
            _grid.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(50, 50, 70)
            _grid.ColumnHeadersDefaultCellStyle.ForeColor = Color.LightGray
            _grid.ColumnHeadersDefaultCellStyle.SelectionBackColor = Color.FromArgb(50, 50, 70)
            ' Columns must exist before PopulateGrid adds rows, because rows look up cells by
            ' column name.
            BuildGridColumns()
            AddHandler _grid.CellFormatting, AddressOf OnCellFormatting

            ' ── Right sidebar ──────────────────────────────────────────────────
            Dim sidebar As New Panel With {
                .Width = 195,
                .BackColor = Color.FromArgb(35, 35, 50),
                .BorderStyle = BorderStyle.FixedSingle
            }

            Dim lblCols As New Label With {
                .Text = Loc.T("TabellaGeneratorForm_Lbl_VisibleColumns"),
                .ForeColor = Color.LightGray,
                .Location = New Point(6, 8),
                .AutoSize = True,
                .Font = New Font("Segoe UI", 8.5F, FontStyle.Bold)
            }

            _colList = New CheckedListBox With {
                .Location = New Point(6, 28),
                .Size = New Size(180, 192),
                .BackColor = Color.FromArgb(45, 45, 60),
                .ForeColor = Color.White,
                .CheckOnClick = True,
                .BorderStyle = BorderStyle.FixedSingle
            }
            ' Items are added in _columns order, so the ItemCheck index in OnColVisibilityChanged
            ' addresses the matching definition.
            For Each def In _columns
                _colList.Items.Add(def.Header, def.Visible)
            Next
            AddHandler _colList.ItemCheck, AddressOf OnColVisibilityChanged

            Dim lblPreset As New Label With {
                .Text = Loc.T("TabellaGeneratorForm_Lbl_Preset"),
                .ForeColor = Color.LightGray,
                .Location = New Point(6, 230),
                .AutoSize = True
            }

            _cboPreset = New ComboBox With {
                .Location = New Point(6, 248),
                .Width = 180,
                .DropDownStyle = ComboBoxStyle.DropDownList,
                .BackColor = Color.FromArgb(55, 55, 75),
                .ForeColor = Color.White
            }
            AddHandler _cboPreset.SelectedIndexChanged, AddressOf OnPresetSelected

            Dim btnSavePreset As New Button With {
                .Text = Loc.T("TabellaGeneratorForm_Btn_SavePreset"),
                .Location = New Point(6, 276),
                .Size = New Size(86, 26),
                .FlatStyle = FlatStyle.Flat,
                .BackColor = Color.FromArgb(50, 70, 100),
                .ForeColor = Color.White
            }
            btnSavePreset.FlatAppearance.BorderColor = Color.FromArgb(70, 100, 140)
            AddHandler btnSavePreset.Click, AddressOf OnSavePreset

            Dim btnDelPreset As New Button With {
                .Text = Loc.T("Common_Delete"),
                .Location = New Point(100, 276),
                .Size = New Size(86, 26),
                .FlatStyle = FlatStyle.Flat,
                .BackColor = Color.FromArgb(80, 40, 40),
                .ForeColor = Color.White
            }
            btnDelPreset.FlatAppearance.BorderColor = Color.FromArgb(110, 60, 60)
            AddHandler btnDelPreset.Click, AddressOf OnDeletePreset

            Dim lblRowH As New Label With {
                .Text = Loc.T("TabellaGeneratorForm_Lbl_RowHeight"),
                .ForeColor = Color.LightGray,
                .Location = New Point(6, 316),
                .AutoSize = True
            }
            ' Range 5–5000 in whole units; OnPresetSelected clamps preset values into this range
            ' before assigning them.
            _nudRowH = New NumericUpDown With {
                .Location = New Point(6, 334),
                .Width = 100,
                .Minimum = 5, .Maximum = 5000,
                .DecimalPlaces = 0, .Value = 50,
                .BackColor = Color.FromArgb(55, 55, 75),
                .ForeColor = Color.White
            }

            Dim lblTxtH As New Label With {
                .Text = Loc.T("TabellaGeneratorForm_Lbl_TextHeight"),
                .ForeColor = Color.LightGray,
                .Location = New Point(6, 360),
                .AutoSize = True
            }
            ' Allows one decimal place, for example 7.5, within 1–1000.
            _nudTxtH = New NumericUpDown With {
                .Location = New Point(6, 378),
                .Width = 100,
                .Minimum = 1, .Maximum = 1000,
                .DecimalPlaces = 1, .Value = 7,
                .BackColor = Color.FromArgb(55, 55, 75),
                .ForeColor = Color.White
            }

            Dim btnAllY As New Button With {
                .Text = Loc.T("TabellaGeneratorForm_Btn_SelectAll"),
                .Location = New Point(6, 418),
                .Size = New Size(86, 24),
                .FlatStyle = FlatStyle.Flat,
                .BackColor = Color.FromArgb(50, 65, 80),
                .ForeColor = Color.White
            }
            btnAllY.FlatAppearance.BorderColor = Color.FromArgb(70, 90, 110)
            ' Select and deselect touch item rows only; header rows keep their checked box.
            AddHandler btnAllY.Click, Sub(s, ev) SetAllIncluded(True)

            Dim btnAllN As New Button With {
                .Text = Loc.T("TabellaGeneratorForm_Btn_DeselectAll"),
                .Location = New Point(100, 418),
                .Size = New Size(86, 24),
                .FlatStyle = FlatStyle.Flat,
                .BackColor = Color.FromArgb(50, 65, 80),
                .ForeColor = Color.White
            }
            btnAllN.FlatAppearance.BorderColor = Color.FromArgb(70, 90, 110)
            AddHandler btnAllN.Click, Sub(s, ev) SetAllIncluded(False)

            sidebar.Controls.AddRange(New Control() {
                lblCols, _colList,
                lblPreset, _cboPreset, btnSavePreset, btnDelPreset,
                lblRowH, _nudRowH,
                lblTxtH, _nudTxtH,
                btnAllY, btnAllN
            })

            ' ── Bottom buttons ─────────────────────────────────────────────────
            Dim btnOk As New Button With {
                .Text = Loc.T("TabellaGeneratorForm_Btn_InsertTable"),
                .Size = New Size(160, 32),
                .FlatStyle = FlatStyle.Flat,
                .BackColor = Color.FromArgb(55, 95, 145),
                .ForeColor = Color.White,
                .DialogResult = DialogResult.OK
            }
            btnOk.FlatAppearance.BorderColor = Color.FromArgb(80, 130, 190)
            Dim btnCancel As New Button With {
                .Text = Loc.T("Common_Cancel"),
                .Size = New Size(100, 32),
                .FlatStyle = FlatStyle.Flat,
                .BackColor = Color.FromArgb(70, 40, 40),
                .ForeColor = Color.White,
                .DialogResult = DialogResult.Cancel
            }
            btnCancel.FlatAppearance.BorderColor = Color.FromArgb(100, 60, 60)
            AcceptButton = btnOk
            CancelButton = btnCancel

            ' The order matters: LayoutControls finds the sidebar and the two buttons by their
            ' positions 1, 2 and 3 in this collection.
            Controls.AddRange(New Control() {_grid, sidebar, btnOk, btnCancel})
            AddHandler Me.Resize, AddressOf OnFormResize

            ' The combo is filled after its SelectedIndexChanged handler is attached, but adding
            ' items leaves no selection, so no preset is applied at startup.
            RefreshPresetCombo()
            PopulateGrid()
            LayoutControls()
        End Sub

        ''' <summary>
        ''' Adds one editable checkbox column named "chk" and one read-only text column per
        ''' definition, named "col_" plus the Id. Only the description column fills the leftover
        ''' width; the others get fixed widths. This is called once from BuildUI, so the handlers
        ''' are attached once.
        ''' </summary>
        Private Sub BuildGridColumns()
            _grid.Columns.Clear()
            ' Include checkbox
            Dim chkCol As New DataGridViewCheckBoxColumn With {
                .HeaderText = "✓", .Width = 28,
                .Resizable = DataGridViewTriState.False,
                .Name = "chk"
            }
            _grid.Columns.Add(chkCol)
            ' Data columns
            For Each def In _columns
                Dim col As New DataGridViewTextBoxColumn With {
                    .HeaderText = def.Header,
                    .ReadOnly = True,
                    .Name = "col_" & def.Id,
                    .Visible = def.Visible,
                    .AutoSizeMode = If(def.Id = "desc", DataGridViewAutoSizeColumnMode.Fill, DataGridViewAutoSizeColumnMode.None),
                    .Width = If(def.Id = "desc", 200, If(def.Id = "pos", 60, If(def.Id = "qty", 38, If(def.Id = "mod", 100, 60))))
                }
                _grid.Columns.Add(col)
            Next
            AddHandler _grid.CurrentCellDirtyStateChanged, AddressOf OnDirtyState
            AddHandler _grid.CellValueChanged, AddressOf OnCellChanged
        End Sub

        ''' <summary>
        ''' Fills the grid from _flatRows, with each row's Tag pointing at its TabellaRowData so
        ''' later checkbox edits update the same object. OnCellChanged is detached while the rows
        ''' are filled, so setting the checkbox values does not feed back into Include.
        ''' </summary>
        Private Sub PopulateGrid()
            RemoveHandler _grid.CellValueChanged, AddressOf OnCellChanged
            _grid.Rows.Clear()
            For Each rowData In _flatRows
                Dim idx = _grid.Rows.Add()
                Dim row = _grid.Rows(idx)
                row.Tag = rowData
                ' Header rows always show a checked box; their own Include value is never
                ' consulted.
                row.Cells("chk").Value = rowData.IsLocaleHeader OrElse rowData.Include
                If rowData.IsLocaleHeader Then
                    row.Cells("col_mod").Value = rowData.Modello
                Else
                    For Each def In _columns
                        Dim colKey = "col_" & def.Id
                        ' Values are written for hidden columns too, so showing a column later
                        ' needs no refill.
                        If _grid.Columns.Contains(colKey) Then
                            row.Cells(colKey).Value = GetColValue(rowData, def.Id)
                        End If
                    Next
                End If
            Next
            AddHandler _grid.CellValueChanged, AddressOf OnCellChanged
        End Sub

        ''' <summary>
        ''' Restyles only cells of header rows. Item rows and the column header row (RowIndex -1)
        ''' keep the grid defaults.
        ''' </summary>
        Private Sub OnCellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
            If e.RowIndex < 0 Then Return
            Dim rowData = TryCast(_grid.Rows(e.RowIndex).Tag, TabellaRowData)
            If rowData Is Nothing OrElse Not rowData.IsLocaleHeader Then Return
            e.CellStyle.BackColor = LocaleHdrBack
            e.CellStyle.SelectionBackColor = Color.FromArgb(30, 110, 130)
            e.CellStyle.ForeColor = LocaleHdrFore
            e.CellStyle.SelectionForeColor = LocaleHdrFore
            e.CellStyle.Font = _localeHdrFont
        End Sub

        ''' <summary>
        ''' Maps a column Id to the row field, formatted as text. An unknown Id yields an empty
        ''' string.
        ''' </summary>
        Private Shared Function GetColValue(row As TabellaRowData, colId As String) As String
            Select Case colId
                Case "pos" : Return row.Posizione
                Case "qty" : Return row.Qty.ToString()
                Case "mod" : Return row.Modello
                Case "desc" : Return row.Descrizione
                Case "dbit" : Return row.DbItaliano
                Case "kwg" : Return row.KWGas
                Case "kww" : Return row.KWatt
                Case "diml" : Return row.DimL
                Case "dimp" : Return row.DimP
                Case "dimh" : Return row.DimH
                Case "peso" : Return row.Peso
                Case Else : Return ""
            End Select
        End Function

        ' ── Layout ────────────────────────────────────────────────────────────────
        Private Const Sidebar_Width As Integer = 197
        Private Const Bottom_Bar_Height As Integer = 48

        ''' <summary>
        ''' Places the grid at the left, the sidebar to its right and the buttons at the bottom
        ''' right. For a 944×601 client area, the grid is 737 wide and 547 high, the sidebar starts
        ''' at x 745, OK sits at (774, 561) and Cancel at (664, 561). Math.Max keeps the grid at
        ''' least 100 wide and the content height at least 50 when the form is tiny.
        ''' </summary>
        Private Sub LayoutControls()
            Dim gridW = Math.Max(ClientSize.Width - Sidebar_Width - 10, 100)
            Dim totalH = Math.Max(ClientSize.Height - Bottom_Bar_Height, 50)
            _grid.SetBounds(6, 6, gridW, totalH - 6)
            CType(Me.Controls(1), Panel).SetBounds(gridW + 8, 6, Sidebar_Width, totalH - 6)
            CType(Me.Controls(2), Button).Location = New Point(ClientSize.Width - 170, ClientSize.Height - 40)
            CType(Me.Controls(3), Button).Location = New Point(ClientSize.Width - 280, ClientSize.Height - 40)
        End Sub

        Private Sub OnFormResize(sender As Object, e As EventArgs)
            LayoutControls()
        End Sub

        ''' <summary>
        ''' ItemCheck fires before the check state changes, so the new state is read from e.NewValue
        ''' rather than from the list.
        ''' </summary>
        Private Sub OnColVisibilityChanged(sender As Object, e As ItemCheckEventArgs)
            Dim def = _columns(e.Index)
            def.Visible = (e.NewValue = CheckState.Checked)
            Dim colKey = "col_" & def.Id
            If _grid.Columns.Contains(colKey) Then _grid.Columns(colKey).Visible = def.Visible
        End Sub

        ''' <summary>
        ''' By default a checkbox edit is not committed until the cell loses focus. Committing on
        ''' the dirty event makes CellValueChanged fire at once, so Include follows every click.
        ''' </summary>
        Private Sub OnDirtyState(sender As Object, e As EventArgs)
            If _grid.IsCurrentCellDirty Then _grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End Sub

        ''' <summary>
        ''' Updates Include only for the checkbox column of an item row. Toggling a header row's box
        ''' has no effect on the output.
        ''' </summary>
        Private Sub OnCellChanged(sender As Object, e As DataGridViewCellEventArgs)
            If e.ColumnIndex < 0 OrElse e.RowIndex < 0 Then Return
            If _grid.Columns(e.ColumnIndex).Name <> "chk" Then Return
            Dim rowData = TryCast(_grid.Rows(e.RowIndex).Tag, TabellaRowData)
            If rowData Is Nothing OrElse rowData.IsLocaleHeader Then Return
            rowData.Include = CBool(_grid.Rows(e.RowIndex).Cells("chk").Value)
        End Sub

        ''' <summary>
        ''' Sets both the cell and Include directly, with OnCellChanged detached so each row is not
        ''' handled twice.
        ''' </summary>
        Private Sub SetAllIncluded(value As Boolean)
            RemoveHandler _grid.CellValueChanged, AddressOf OnCellChanged
            For Each row As DataGridViewRow In _grid.Rows
                Dim rowData = TryCast(row.Tag, TabellaRowData)
                If rowData Is Nothing OrElse rowData.IsLocaleHeader Then Continue For
                row.Cells("chk").Value = value
                rowData.Include = value
            Next
            AddHandler _grid.CellValueChanged, AddressOf OnCellChanged
        End Sub

        ' ── Presets ───────────────────────────────────────────────────────────────
        Private Function LegacyPresetsFile() As String
            Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TabellaPresets.xml")
        End Function

        ''' <summary>
        ''' Loads presets from the per-user file, or from the file beside the executable if the
        ''' per-user one is missing. With neither, the list stays empty. Any parse or IO error is
        ''' swallowed, and presets read before the error are kept. A preset with no name is dropped.
        ''' A missing or unparsable height leaves that property at the preset object's own value.
        ''' </summary>
        Private Sub LoadPresets()
            _presets.Clear()
            Dim path As String = _presetsFile
            If Not File.Exists(path) Then
                Dim legacy = LegacyPresetsFile()
                If File.Exists(legacy) Then
                    path = legacy
                Else
                    Return
                End If
            End If
            Try
                Dim doc As New XmlDocument() : doc.Load(path)
                For Each n As XmlElement In doc.SelectNodes("//Preset")
                    Dim pd As New TabellaPresetData With {.Name = n.GetAttribute("name")}
                    Dim rH As Double = 50.0
                    ' Parsing uses the invariant culture to match SavePresets, so "7.5" reads the
                    ' same whatever the system locale.
                    If Double.TryParse(n.GetAttribute("rowHeight"), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, rH) Then pd.RowHeight = rH
                    Dim tH As Double = 7.0
                    If Double.TryParse(n.GetAttribute("textHeight"), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, tH) Then pd.TextHeight = tH

                    Dim colNode = TryCast(n.SelectSingleNode("Columns"), XmlElement)
                    If colNode IsNot Nothing Then
                        ' Only Ids from the catalogue are read. A missing or non-Boolean attribute
                        ' adds no entry, so that column keeps its current visibility when the
                        ' preset is applied.
                        For Each def In _allColDefs
                            Dim vis As Boolean = True
                            If Boolean.TryParse(colNode.GetAttribute(def.Id), vis) Then
                                pd.ColVisibility(def.Id) = vis
                            End If
                        Next
                    End If
                    If Not String.IsNullOrEmpty(pd.Name) Then _presets.Add(pd)
                Next
            Catch
                ' Corrupt preset file: ignore it.
            End Try
            ' When the data came from the fallback file and yielded at least one preset, the
            ' presets are written to the per-user file, so the next load reads from there.
            If path <> _presetsFile AndAlso _presets.Count > 0 Then SavePresets()
        End Sub

        ''' <summary>
        ''' Rewrites the whole preset file from _presets, creating the folder if needed. Heights use
        ''' the invariant culture, and each column visibility becomes an attribute named by its Id
        ''' with value "True" or "False". Any failure is reported in a warning box and the in-memory
        ''' list stays as it is.
        ''' </summary>
        Private Sub SavePresets()
            Try
                Dim dir = IO.Path.GetDirectoryName(_presetsFile)
                If Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
                Dim doc As New XmlDocument()
                Dim root = doc.CreateElement("TabellaPresets")
                doc.AppendChild(root)
                For Each pd In _presets
                    Dim n = doc.CreateElement("Preset")
                    n.SetAttribute("name", pd.Name)
                    n.SetAttribute("rowHeight", pd.RowHeight.ToString(Globalization.CultureInfo.InvariantCulture))
                    n.SetAttribute("textHeight", pd.TextHeight.ToString(Globalization.CultureInfo.InvariantCulture))
                    Dim cols = doc.CreateElement("Columns")
                    For Each kv In pd.ColVisibility
                        cols.SetAttribute(kv.Key, kv.Value.ToString())
                    Next
                    n.AppendChild(cols)
                    root.AppendChild(n)
                Next
                doc.Save(_presetsFile)
            Catch ex As Exception
                MessageBox.Show(Loc.T("TabellaGeneratorForm_Msg_SavePresetFailed", ex.Message), Loc.T("TabellaGeneratorForm_MsgCaption_Tabella"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Sub

        ''' <summary>
        ''' Clearing the items also clears the selection, so after a refresh no preset is selected
        ''' until an index is set.
        ''' </summary>
        Private Sub RefreshPresetCombo()
            _cboPreset.Items.Clear()
            For Each pd In _presets
                _cboPreset.Items.Add(pd.Name)
            Next
        End Sub

        ''' <summary>
        ''' Applies the selected preset. Only columns the preset mentions change visibility, in the
        ''' definitions, the checked list and the grid. ItemCheck is detached while the boxes are
        ''' set, since visibility is already written here. The heights are clamped to the spinner
        ''' ranges, because assigning a value outside them throws; a stored row height of 10000
        ''' becomes 5000.
        ''' </summary>
        Private Sub OnPresetSelected(sender As Object, e As EventArgs)
            If _cboPreset.SelectedIndex < 0 OrElse _cboPreset.SelectedIndex >= _presets.Count Then Return
            Dim pd = _presets(_cboPreset.SelectedIndex)
            RemoveHandler _colList.ItemCheck, AddressOf OnColVisibilityChanged
            For i = 0 To _columns.Count - 1
                Dim def = _columns(i)
                If pd.ColVisibility.ContainsKey(def.Id) Then
                    def.Visible = pd.ColVisibility(def.Id)
                    _colList.SetItemChecked(i, def.Visible)
                    Dim colKey = "col_" & def.Id
                    If _grid.Columns.Contains(colKey) Then _grid.Columns(colKey).Visible = def.Visible
                End If
            Next
            AddHandler _colList.ItemCheck, AddressOf OnColVisibilityChanged
            _nudRowH.Value = Math.Max(_nudRowH.Minimum, Math.Min(_nudRowH.Maximum, CDec(pd.RowHeight)))
            _nudTxtH.Value = Math.Max(_nudTxtH.Minimum, Math.Min(_nudTxtH.Maximum, CDec(pd.TextHeight)))
        End Sub

        ''' <summary>
        ''' Asks for a name, offering the selected preset's name by default. A blank or cancelled
        ''' input does nothing. A name that matches an existing preset, ignoring case, overwrites it
        ''' in place; otherwise a new preset is added at the end. The current visibility of every
        ''' column and both spinner values are stored, and the file is rewritten.
        ''' </summary>
        Private Sub OnSavePreset(sender As Object, e As EventArgs)
            Dim defaultName As String = If(_cboPreset.SelectedIndex >= 0, CStr(_cboPreset.SelectedItem), "")
            Dim presetName = InputBox(Loc.T("TabellaGeneratorForm_InputDlg_PresetNamePrompt"),
                                Loc.T("TabellaGeneratorForm_InputDlg_PresetNameTitle"), defaultName)
            If String.IsNullOrWhiteSpace(presetName) Then Return
            Dim existing = _presets.Find(Function(p) p.Name.Equals(presetName, StringComparison.OrdinalIgnoreCase))
            If existing Is Nothing Then
                existing = New TabellaPresetData With {.Name = presetName}
                _presets.Add(existing)
            End If
            existing.ColVisibility.Clear()
            For Each def In _columns
                existing.ColVisibility(def.Id) = def.Visible
            Next
            existing.RowHeight = CDbl(_nudRowH.Value)
            existing.TextHeight = CDbl(_nudTxtH.Value)
            SavePresets()
            RefreshPresetCombo()
            ' Re-selecting the saved preset triggers OnPresetSelected, which reapplies the values
            ' just stored and leaves the form unchanged.
            _cboPreset.SelectedIndex = _presets.IndexOf(existing)
        End Sub

        ''' <summary>
        ''' Deletes the selected preset after a Yes confirmation and rewrites the file. Columns and
        ''' heights already applied stay as they are, and the combo is left with no selection.
        ''' </summary>
        Private Sub OnDeletePreset(sender As Object, e As EventArgs)
            If _cboPreset.SelectedIndex < 0 Then Return
            Dim pd = _presets(_cboPreset.SelectedIndex)
            If MessageBox.Show(Loc.T("TabellaGeneratorForm_Msg_ConfirmDeletePreset", pd.Name), Loc.T("TabellaGeneratorForm_ConfirmDeletePreset_Title"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                _presets.RemoveAt(_cboPreset.SelectedIndex)
                SavePresets()
                RefreshPresetCombo()
            End If
        End Sub

        ''' <summary>
        ''' Builds the outputs only for an OK close; a Cancel close leaves them untouched. Excluded
        ''' items are removed first, then each header is kept only if the next row is an item. For
        ''' example, [H1, a excluded, H2, b] first becomes [H1, H2, b]; H1 is followed by H2 and is
        ''' dropped, giving [H2, b].
        ''' </summary>
        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            If DialogResult = DialogResult.OK Then
                OutputRows = _flatRows.Where(Function(r) r.IsLocaleHeader OrElse r.Include).ToList()

                ' Remove locale headers that have no visible items
                Dim filtered As New List(Of TabellaRowData)
                For i = 0 To OutputRows.Count - 1
                    Dim r = OutputRows(i)
                    If r.IsLocaleHeader Then
                        Dim hasItems = False
                        For j = i + 1 To OutputRows.Count - 1
                            If OutputRows(j).IsLocaleHeader Then Exit For
                            If Not OutputRows(j).IsLocaleHeader Then hasItems = True : Exit For
                        Next
                        If hasItems Then filtered.Add(r)
                    Else
                        filtered.Add(r)
                    End If
                Next
                OutputRows = filtered

                ' The list holds the form's own column definitions in catalogue order, not copies.
                OutputColumns = _columns.Where(Function(c) c.Visible).ToList()
                RowHeightWorld = CDbl(_nudRowH.Value)
                TextHeightWorld = CDbl(_nudTxtH.Value)
            End If
            MyBase.OnFormClosing(e)
        End Sub

    End Class

End Namespace
