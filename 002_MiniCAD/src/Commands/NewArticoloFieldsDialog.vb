' Two modal dark-themed dialogs live here. NewArticoloFieldsDialog collects the model, a short
' description, three dimensions and a price list, and returns them through read-only properties
' that the caller reads after ShowDialog. ExtraFolderPickerDialog fills a combo of destination
' folders and can create a new child folder under the current selection, then reloads the list and
' selects the new folder. Both data operations use the HTTP API client when
' AppSettings.AsOfferteUsesApi is set and otherwise open a direct SQL connection built from
' AppSettings.AsOfferteConnectionString.
Imports MiniCAD.Drawing
Imports MiniCAD.Localization

Namespace MiniCAD.Commands

    ' ─── Finestra per inserimento campi articolo ──────────────────────────────
    Friend Class NewArticoloFieldsDialog

        ''' <summary>
        ''' Trimmed text of the model box. OnOkClick rejects whitespace-only input, so after an OK
        ''' close this value is never empty.
        ''' </summary>
        Public ReadOnly Property Modello As String
            Get
                Return _txtModel.Text.Trim()
            End Get
        End Property

        Public ReadOnly Property DescrizioneBreve As String
            Get
                Return _txtDescr.Text.Trim()
            End Get
        End Property

        ''' <summary>
        ''' The dimensions are returned as raw trimmed strings with no numeric parsing or
        ''' validation. Each may be empty, and the caller must convert them.
        ''' </summary>
        Public ReadOnly Property Larghezza As String
            Get
                Return _txtLarg.Text.Trim()
            End Get
        End Property

        Public ReadOnly Property Altezza As String
            Get
                Return _txtAlt.Text.Trim()
            End Get
        End Property

        Public ReadOnly Property Profondita As String
            Get
                Return _txtProf.Text.Trim()
            End Get
        End Property

        ''' <summary>
        ''' Falls back to "L01" when no item is selected. The constructor selects index 0 in a
        ''' DropDownList combo, so a selection normally always exists.
        ''' </summary>
        Public ReadOnly Property Listino As String
            Get
                Return If(_cmbListino.SelectedItem, "L01").ToString()
            End Get
        End Property

        ''' <summary>
        ''' initialModel pre-fills the model box, and Nothing becomes an empty string. The other
        ''' fields start blank and the price list starts on its first entry.
        ''' </summary>
        Public Sub New(initialModel As String)
            ' Theme dark
            Text = Loc.T("InsertNewArticoloCommand_Dialog_Title")
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterParent
            ClientSize = New Size(420, 260)
            MaximizeBox = False : MinimizeBox = False
            BackColor = Color.FromArgb(40, 40, 55)
            ForeColor = Color.White
            ' Shared layout coordinates: C1 is the label column x, L1 the label width, TX the
            ' input column x and TW the width of the wide text boxes. Each label sits 3 px below
            ' its box, for example label y 18 against box y 15, so the two line up visually.
            Dim C1 As Integer = 14, L1 As Integer = 110, TX As Integer = 130, TW As Integer = 270

            Dim lm = New Label() With {.Text = Loc.T("InsertNewArticoloCommand_Label_Model"), .Location = New Point(C1, 18), .Size = New Size(L1, 18), .ForeColor = Color.LightGray}
            _txtModel = New TextBox() With {.Location = New Point(TX, 15), .Width = TW, .Text = If(initialModel, ""), .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.White, .BorderStyle = BorderStyle.FixedSingle}

            Dim ld = New Label() With {.Text = Loc.T("InsertNewArticoloCommand_Field_ShortDescr"), .Location = New Point(C1, 50), .Size = New Size(L1, 18), .ForeColor = Color.LightGray}
            _txtDescr = New TextBox() With {.Location = New Point(TX, 47), .Width = TW, .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.White, .BorderStyle = BorderStyle.FixedSingle}

            Dim llg = New Label() With {.Text = Loc.T("InsertNewArticoloCommand_Field_Width"), .Location = New Point(C1, 84), .Size = New Size(L1, 18), .ForeColor = Color.LightGray}
            ' The three dimension boxes use a fixed width of 120 instead of TW because they hold
            ' short values.
            _txtLarg = New TextBox() With {.Location = New Point(TX, 81), .Width = 120, .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.White, .BorderStyle = BorderStyle.FixedSingle}

            Dim lha = New Label() With {.Text = Loc.T("InsertNewArticoloCommand_Field_Height"), .Location = New Point(C1, 116), .Size = New Size(L1, 18), .ForeColor = Color.LightGray}
            _txtAlt = New TextBox() With {.Location = New Point(TX, 113), .Width = 120, .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.White, .BorderStyle = BorderStyle.FixedSingle}

            Dim lp = New Label() With {.Text = Loc.T("InsertNewArticoloCommand_Field_Depth"), .Location = New Point(C1, 148), .Size = New Size(L1, 18), .ForeColor = Color.LightGray}
            _txtProf = New TextBox() With {.Location = New Point(TX, 145), .Width = 120, .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.White, .BorderStyle = BorderStyle.FixedSingle}

            Dim ll2 = New Label() With {.Text = Loc.T("InsertNewArticoloCommand_Field_Listino"), .Location = New Point(C1, 180), .Size = New Size(L1, 18), .ForeColor = Color.LightGray}
            _cmbListino = New ComboBox() With {.Location = New Point(TX, 177), .Width = 120, .DropDownStyle = ComboBoxStyle.DropDownList, .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
            ' The price list is a fixed set of three codes. SelectedIndex 0 makes "L01" the
            ' default, which matches the Listino fallback.
            _cmbListino.Items.AddRange(New Object() {"L01", "L02", "L03"}) : _cmbListino.SelectedIndex = 0

            ' The OK button has no DialogResult of its own, so every close with OK has to pass
            ' through OnOkClick's validation. The Cancel button carries DialogResult.Cancel and
            ' closes the dialog directly.
            _btnOk = New Button() With {.Text = Loc.T("Common_OK"), .Location = New Point(190, 216), .Width = 110, .Height = 30, .BackColor = Color.FromArgb(55, 90, 145), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
            Dim btnC = New Button() With {.Text = Loc.T("Common_Cancel"), .Location = New Point(306, 216), .Width = 100, .Height = 30, .DialogResult = DialogResult.Cancel, .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.LightGray, .FlatStyle = FlatStyle.Flat}
            _btnOk.FlatAppearance.BorderColor = Color.FromArgb(80, 100, 130)
            btnC.FlatAppearance.BorderColor = Color.FromArgb(80, 100, 130)
            AddHandler _btnOk.Click, AddressOf OnOkClick
            ' AcceptButton routes Enter through OnOkClick as well, and CancelButton makes Esc act
            ' like Cancel.
            AcceptButton = _btnOk : CancelButton = btnC

            Controls.AddRange(New Control() {
                lm, _txtModel, ld, _txtDescr, llg, _txtLarg,
                lha, _txtAlt, lp, _txtProf, ll2, _cmbListino, _btnOk, btnC})
        End Sub

        ''' <summary>
        ''' When the model is blank, this shows a warning, moves focus back to the model box and
        ''' returns, so the dialog stays open. Otherwise it sets DialogResult to OK, which closes
        ''' the modal dialog.
        ''' </summary>
        Private Sub OnOkClick(sender As Object, e As EventArgs)
            If String.IsNullOrWhiteSpace(_txtModel.Text) Then
                MessageBox.Show(Loc.T("InsertNewArticoloCommand_Msg_ModelRequired"), Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                _txtModel.Focus() : Return
            End If
            DialogResult = DialogResult.OK
        End Sub

    End Class

    ' ─── Dialog scelta cartella destinazione ──────────────────────────────────
    Friend Class ExtraFolderPickerDialog

        ''' <summary>
        ''' SelectedValue holds the folder's Idx because ValueMember is "Idx". The property yields 0
        ''' when nothing is selected, and OnNewFolder treats 0 as having no parent folder.
        ''' </summary>
        Public ReadOnly Property DestFolderIdx As Integer
            Get
                Return If(_cmbDestFolder.SelectedValue Is Nothing, 0, CInt(_cmbDestFolder.SelectedValue))
            End Get
        End Property

        ''' <summary>
        ''' The constructor builds the controls and then loads the folder list with
        ''' RefreshDestFolders(0), so the first loaded folder becomes the initial selection.
        ''' </summary>
        Public Sub New()
            Text = Loc.T("InsertNewArticoloCommand_ExtraDialog_Title")
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterParent
            ClientSize = New Size(420, 130)
            MaximizeBox = False : MinimizeBox = False
            BackColor = Color.FromArgb(40, 40, 55)
            ForeColor = Color.White

            Dim lbl = New Label() With {.Text = Loc.T("InsertNewArticoloCommand_Label_DestFolder"), .Location = New Point(14, 14), .AutoSize = True, .ForeColor = Color.LightGray}
            _cmbDestFolder = New ComboBox() With {
                .Location = New Point(14, 38), .Width = 300,
                .DropDownStyle = ComboBoxStyle.DropDownList,
                .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat}

            Dim btnNewFolder = New Button() With {
                .Text = Loc.T("InsertNewArticoloCommand_Button_NewFolder"), .Location = New Point(322, 36), .Width = 84, .Height = 26,
                .FlatStyle = FlatStyle.Flat, .BackColor = Color.FromArgb(55, 90, 145), .ForeColor = Color.White}
            btnNewFolder.FlatAppearance.BorderColor = Color.FromArgb(80, 100, 130)

            ' Unlike the fields dialog, this OK button carries DialogResult.OK directly, so the
            ' dialog can close while DestFolderIdx is still 0.
            Dim btnOk = New Button() With {.Text = Loc.T("Common_OK"), .Location = New Point(190, 84), .Width = 110, .Height = 30, .DialogResult = DialogResult.OK, .BackColor = Color.FromArgb(55, 90, 145), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
            Dim btnCancel = New Button() With {.Text = Loc.T("Common_Cancel"), .Location = New Point(306, 84), .Width = 100, .Height = 30, .DialogResult = DialogResult.Cancel, .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.LightGray, .FlatStyle = FlatStyle.Flat}
            btnOk.FlatAppearance.BorderColor = Color.FromArgb(80, 100, 130)
            btnCancel.FlatAppearance.BorderColor = Color.FromArgb(80, 100, 130)
            AcceptButton = btnOk : CancelButton = btnCancel

            AddHandler btnNewFolder.Click, AddressOf OnNewFolder

            Controls.AddRange(New Control() {lbl, _cmbDestFolder, btnNewFolder, btnOk, btnCancel})

            RefreshDestFolders(0)
        End Sub

        ''' <summary>
        ''' This method fetches the folder list from the API or from SQL and binds it to the combo.
        ''' A nonzero selectIdx then selects the matching folder by Idx. Any failure only shows a
        ''' warning and leaves the combo's earlier contents in place.
        ''' </summary>
        Private Sub RefreshDestFolders(selectIdx As Integer)
            Try
                Dim lst As List(Of MiniCADLicensing.AsOfferteRepository.ExtraFolder)
                If AppSettings.AsOfferteUsesApi Then
                    Dim lic = Licensing.LicenseGate.CurrentLicense
                    lst = MiniCADLicensing.AcadSelectorApiClient.GetExtraFolders(
                        AppSettings.AsOfferteApiBaseUrl, lic.ApiKey, lic.TableName, lic.CodiceCliente)
                Else
                    ' The Using block closes the connection as soon as the list has been read.
                    Using cn = New SqlClient.SqlConnection(AppSettings.AsOfferteConnectionString)
                        cn.Open()
                        lst = MiniCADLicensing.AsOfferteRepository.GetExtraFolders(cn)
                    End Using
                End If
                _cmbDestFolder.DataSource = lst
                _cmbDestFolder.DisplayMember = "Display"
                _cmbDestFolder.ValueMember = "Idx"
                ' The selection is set after ValueMember so that selectIdx is matched against each
                ' folder's Idx and not against the item object.
                If selectIdx <> 0 Then _cmbDestFolder.SelectedValue = selectIdx
            Catch ex As Exception
                MessageBox.Show(Loc.T("InsertNewArticoloCommand_Msg_ExtraFoldersReadFailed", ex.Message),
                    Loc.T("InsertNewArticoloCommand_Caption_Extra"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Sub

        ''' <summary>
        ''' This asks for a folder name and creates it under the current selection. A cancelled or
        ''' blank InputBox returns without creating anything. After creation the list is reloaded
        ''' and the new Idx is selected, so DestFolderIdx then points at the new folder.
        ''' </summary>
        Private Sub OnNewFolder(sender As Object, e As EventArgs)
            Dim name = InputBox(Loc.T("InsertNewArticoloCommand_InputBox_NewFolderPrompt"), Loc.T("InsertNewArticoloCommand_InputBox_NewFolderTitle"), "").Trim()
            If String.IsNullOrWhiteSpace(name) Then Return
            Try
                Dim newIdx As Integer
                If AppSettings.AsOfferteUsesApi Then
                    Dim lic = Licensing.LicenseGate.CurrentLicense
                    ' On the API path DestFolderIdx is passed through unchanged, including 0 when
                    ' nothing is selected.
                    newIdx = MiniCADLicensing.AcadSelectorApiClient.CreateExtraFolder(
                        AppSettings.AsOfferteApiBaseUrl, lic.ApiKey, lic.TableName, lic.CodiceCliente,
                        DestFolderIdx, name)
                Else
                    Using cn = New SqlClient.SqlConnection(AppSettings.AsOfferteConnectionString)
                        cn.Open()
                        ' On the SQL path a parent of 0 is replaced by the index returned from
                        ' GetOrCreateExtraRootIdx. The new folder therefore always gets a concrete
                        ' parent.
                        Dim parentFgp = DestFolderIdx
                        If parentFgp = 0 Then parentFgp = MiniCADLicensing.AsOfferteRepository.GetOrCreateExtraRootIdx(cn)
                        newIdx = MiniCADLicensing.AsOfferteRepository.InsertFamiglia(cn, parentFgp, name)
                    End Using
                End If
                ' Rebinding replaces the DataSource, which is why the parent was read before this
                ' call. The new index then becomes the selection.
                RefreshDestFolders(newIdx)
            Catch ex As Exception
                MessageBox.Show(Loc.T("InsertNewArticoloCommand_Msg_FolderCreateError", ex.Message),
                    Loc.T("InsertNewArticoloCommand_Caption_Extra"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Sub

    End Class

End Namespace
