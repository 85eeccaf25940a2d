Imports System.IO

Namespace MiniCAD.Forms

    ''' <summary>
    ''' Elenco dei file DWG/DXF sotto una cartella base (sottocartelle comprese), con OK/Annulla:
    ''' base di <see cref="CartiglioSelectorForm"/> e <see cref="SimboliEsecutiviSelectorForm"/>.
    ''' </summary>
    Friend Class DwgFolderSelectorForm
        Inherits Form

        ''' <summary>
        ''' Nothing becomes "", so LoadFiles and the relative-name Substring never see null.
        ''' </summary>
        Private ReadOnly _basePath As String
        Private ReadOnly _list As New ListView()
        Private ReadOnly _btnOk As New Button()

        ''' <summary>The file chosen with OK; empty otherwise.</summary>
        Public Property SelectedDwgPath As String = String.Empty

        ''' <summary>
        ''' Only subclasses call this, each with its folder and title. Files load at the end, so the
        ''' missing-folder warning shows before the form itself.
        ''' </summary>
        Protected Sub New(basePath As String, title As String)
            _basePath = If(basePath, "")
            Text = title
            ClientSize = New Size(520, 420)
            StartPosition = FormStartPosition.CenterParent
            FormBorderStyle = FormBorderStyle.SizableToolWindow
            BackColor = Color.FromArgb(40, 40, 55)
            ForeColor = Color.White

            _list.SetBounds(8, 8, 504, 360)
            _list.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
            _list.View = View.Details
            _list.FullRowSelect = True
            _list.MultiSelect = False
            _list.HideSelection = False
            _list.BackColor = Color.FromArgb(28, 28, 40)
            _list.ForeColor = Color.White
            _list.Columns.Add(Localization.Loc.T("DwgFileBrowserForm_Column_Name"), 480)
            ' OK is enabled only while an item is selected. Double-click confirms only when an
            ' item is selected.
            AddHandler _list.SelectedIndexChanged, Sub() _btnOk.Enabled = _list.SelectedItems.Count > 0
            AddHandler _list.DoubleClick, Sub() If _list.SelectedItems.Count > 0 Then Confirm()

            _btnOk.Text = Localization.Loc.T("DwgFileBrowserForm_Btn_Select")
            _btnOk.SetBounds(306, 380, 110, 30)
            _btnOk.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
            _btnOk.FlatStyle = FlatStyle.Flat
            _btnOk.BackColor = Color.FromArgb(55, 95, 145)
            _btnOk.Enabled = False
            AddHandler _btnOk.Click, Sub() Confirm()

            Dim btnCancel As New Button With {
                .Text = Localization.Loc.T("Common_Cancel"),
                .Bounds = New Rectangle(422, 380, 90, 30),
                .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right,
                .FlatStyle = FlatStyle.Flat,
                .BackColor = Color.FromArgb(80, 55, 55),
                .DialogResult = DialogResult.Cancel
            }
            ' Enter presses OK, which stays disabled until a selection. Esc presses Cancel, whose
            ' DialogResult closes the dialog.
            AcceptButton = _btnOk
            CancelButton = btnCancel
            Controls.AddRange({_list, _btnOk, btnCancel})
            LoadFiles()
        End Sub

        Private Sub LoadFiles()
            ' For a missing folder the list stays empty and OK stays disabled, so only Cancel
            ' leaves.
            If Not Directory.Exists(_basePath) Then
                MessageBox.Show(Localization.Loc.T("DwgFolderSelectorForm_Msg_FolderMissing", _basePath), Text,
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            ' Extensions match ignoring case. Sorting on the full path ignoring case keeps files
            ' of one subfolder together.
            Dim files = Directory.GetFiles(_basePath, "*.*", SearchOption.AllDirectories) _
                .Where(Function(f) {".dwg", ".dxf"}.Contains(Path.GetExtension(f).ToLowerInvariant())) _
                .OrderBy(Function(f) f, StringComparer.OrdinalIgnoreCase)
            For Each f In files
                ' The name is shown relative to the base folder; the full path rides in Tag.
                _list.Items.Add(New ListViewItem(f.Substring(_basePath.Length).TrimStart(Path.DirectorySeparatorChar, "\"c, "/"c)) With {.Tag = f})
            Next
        End Sub

        ''' <summary>
        ''' Both callers reach this only with a selection, so SelectedItems(0) always exists.
        ''' ShowDialog then returns OK and SelectedDwgPath holds the full path.
        ''' </summary>
        Private Sub Confirm()
            SelectedDwgPath = CStr(_list.SelectedItems(0).Tag)
            DialogResult = DialogResult.OK
            Close()
        End Sub

    End Class

    ''' <summary>Scelta del cartiglio (.dwg) sotto AppSettings.CartigliBasePath.</summary>
    Friend Class CartiglioSelectorForm
        Inherits DwgFolderSelectorForm

        Public Sub New()
            ' Lists drawings under the title-block folder from the settings.
            MyBase.New(Drawing.AppSettings.CartigliBasePath, Localization.Loc.T("CartiglioSelectorForm_Title"))
        End Sub
    End Class

    ''' <summary>Scelta del simbolo esecutivo (.dwg) sotto AppSettings.SimboliEsecutiviBasePath.</summary>
    Friend Class SimboliEsecutiviSelectorForm
        Inherits DwgFolderSelectorForm

        Public Sub New()
            ' Lists drawings under the executive-symbols folder from the settings.
            MyBase.New(Drawing.AppSettings.SimboliEsecutiviBasePath, Localization.Loc.T("SimboliEsecutiviSelectorForm_Title"))
        End Sub
    End Class
End Namespace
