' Shows a dialog that sends one or more reference images and a text prompt to
' OpenAIImage.GenerateRenderingAsync and displays the returned bitmap, which the user can then
' save as PNG or JPEG. The constructor builds the controls and loads named prompt presets from an
' XML file in the roaming application data folder. It then fills the preset combo and seeds the
' image list and prompt from its optional arguments. Each preset add, change or delete updates
' _presets, tries to rewrite the whole XML file through SavePresets, and rebuilds the combo. The
' chosen output size is written back to UserSettings each time it changes.
Imports System.Drawing.Imaging
Imports System.IO


Namespace MiniCAD.Forms
Friend Class AIRenderingForm

    ''' <summary>
    ''' Each Value string is what GenerateRenderingAsync receives as its size argument and what
    ''' UserSettings.AIImageSize stores. List order is the combo's item order, so the first entry is
    ''' the fallback BuildUI picks when the saved value matches none.
    ''' </summary>
    Private ReadOnly _sizeOptions As New Generic.List(Of AISizeOption) From {
        New AISizeOption() With {.DisplayName = Localization.Loc.T("AIRenderingForm_Size_Square"), .Value = "1024x1024"},
        New AISizeOption() With {.DisplayName = Localization.Loc.T("AIRenderingForm_Size_Horizontal"), .Value = "1536x1024"},
        New AISizeOption() With {.DisplayName = Localization.Loc.T("AIRenderingForm_Size_Vertical"), .Value = "1024x1536"},
        New AISizeOption() With {.DisplayName = Localization.Loc.T("AIRenderingForm_Size_Auto"), .Value = "auto"}
    }
    ''' <summary>
    ''' Loaded once when the form is created. OnImageSizeChanged writes to this same instance and
    ''' saves it.
    ''' </summary>
    Private ReadOnly _userSettings As UserSettings = UserSettings.Load()

    ''' <summary>
    ''' Index i of this list corresponds to item i of _cboPreset, because RefreshPresetCombo copies
    ''' the names in list order after every change. OnPresetSelected and OnDeletePreset look presets
    ''' up by combo index and depend on that match.
    ''' </summary>
    Private _presets As New List(Of AIPromptPreset)
    ''' <summary>
    ''' Set only by LoadPresets when reading fails and not cleared anywhere in this class, so once
    ''' it is set, every later SavePresets call during the form's life ends in the warning box.
    ''' </summary>
    Private _presetsLoadError As Exception
    ''' <summary>
    ''' Per-user file under the roaming application data folder. SavePresets creates the MiniCAD
    ''' directory if it does not exist yet.
    ''' </summary>
    Private ReadOnly _presetsFile As String = Path.Combine(
    Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
    "MiniCAD", "airenderingprompts.xml")

    Public Sub New(Optional initialImagePaths As IEnumerable(Of String) = Nothing, Optional initialPrompt As String = Nothing)
        MyBase.New()

        Text = Localization.Loc.T("AIRenderingForm_Title")
        Size = New Size(700, 744)
        MinimumSize = New Size(500, 584)
        StartPosition = FormStartPosition.CenterParent
        BackColor = Color.FromArgb(40, 40, 55)
        ForeColor = Color.White

        ' BuildUI must run first, because the preset loading, combo refresh and seeding below all
        ' use controls it creates.
        BuildUI()

        LoadPresets()
        RefreshPresetCombo()

        ' Paths already in the list are skipped, the same check OnAddImages makes. A null or empty
        ' initialPrompt leaves the prompt box blank.
        If initialImagePaths IsNot Nothing Then
            For Each p In initialImagePaths
                If Not _lstImages.Items.Contains(p) Then _lstImages.Items.Add(p)
            Next
        End If
        If Not String.IsNullOrEmpty(initialPrompt) Then _txtPrompt.Text = initialPrompt
    End Sub

    ' ── Costruzione UI ────────────────────────────────────────────────────────

    Private Sub BuildUI()
        ' Positions are absolute pixels laid out for the initial 700x744 size. The Anchor flags
        ' make the image list, prompt box and result picture stretch with the form, while the
        ' right-hand buttons and the size combo follow the right edge.
        Dim lbl1 = New Label() With {.Text = Localization.Loc.T("AIRenderingForm_Lbl_Images"), .Font = New Font("Segoe UI", 9F, FontStyle.Bold),
                                     .ForeColor = Color.LightGray, .Location = New Point(8, 8), .AutoSize = True}
        ' MultiExtended lets the user select several paths with Shift or Ctrl, so OnRemoveImage
        ' can delete them in one click.
        _lstImages = New ListBox() With {.Location = New Point(8, 28), .Size = New Size(560, 70),
                                         .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
                                         .SelectionMode = SelectionMode.MultiExtended,
                                         .BackColor = Color.FromArgb(35, 35, 50), .ForeColor = Color.White,
                                         .BorderStyle = BorderStyle.FixedSingle}
        _btnAddImages = New Button() With {.Text = Localization.Loc.T("AIRenderingForm_Btn_Add"), .Location = New Point(576, 28), .Size = New Size(96, 30),
                                           .Anchor = AnchorStyles.Top Or AnchorStyles.Right, .FlatStyle = FlatStyle.Flat}
        AddHandler _btnAddImages.Click, AddressOf OnAddImages
        _btnRemoveImage = New Button() With {.Text = Localization.Loc.T("AIRenderingForm_Btn_Remove"), .Location = New Point(576, 64), .Size = New Size(96, 30),
                                             .Anchor = AnchorStyles.Top Or AnchorStyles.Right, .FlatStyle = FlatStyle.Flat}
        AddHandler _btnRemoveImage.Click, AddressOf OnRemoveImage

        Dim lblPresets = New Label() With {.Text = Localization.Loc.T("AIRenderingForm_Lbl_SavedPrompts"), .Font = New Font("Segoe UI", 9F, FontStyle.Bold),
                                           .ForeColor = Color.LightGray, .Location = New Point(8, 106), .AutoSize = True}
        _cboPreset = New ComboBox() With {.Location = New Point(8, 126), .Size = New Size(300, 24),
                                          .Anchor = AnchorStyles.Top Or AnchorStyles.Left,
                                          .DropDownStyle = ComboBoxStyle.DropDownList,
                                          .BackColor = Color.FromArgb(35, 35, 50), .ForeColor = Color.White}
        AddHandler _cboPreset.SelectedIndexChanged, AddressOf OnPresetSelected

        _btnSavePreset = New Button() With {.Text = Localization.Loc.T("Common_Save"), .Location = New Point(316, 125), .Size = New Size(80, 26),
                                            .Anchor = AnchorStyles.Top Or AnchorStyles.Left, .FlatStyle = FlatStyle.Flat}
        AddHandler _btnSavePreset.Click, AddressOf OnSavePreset

        _btnDeletePreset = New Button() With {.Text = Localization.Loc.T("Common_Delete"), .Location = New Point(400, 125), .Size = New Size(80, 26),
                                              .Anchor = AnchorStyles.Top Or AnchorStyles.Left, .FlatStyle = FlatStyle.Flat}
        AddHandler _btnDeletePreset.Click, AddressOf OnDeletePreset

        Dim lblSize = New Label() With {.Text = Localization.Loc.T("AIRenderingForm_Lbl_Resolution"), .Font = New Font("Segoe UI", 9F, FontStyle.Bold),
                                        .ForeColor = Color.LightGray, .Location = New Point(496, 106), .Anchor = AnchorStyles.Top Or AnchorStyles.Right, .AutoSize = True}
        _cboSize = New ComboBox() With {.Location = New Point(496, 126), .Size = New Size(176, 24),
                                          .Anchor = AnchorStyles.Top Or AnchorStyles.Right,
                                          .DropDownStyle = ComboBoxStyle.DropDownList,
                                          .BackColor = Color.FromArgb(35, 35, 50), .ForeColor = Color.White}
        _cboSize.Items.AddRange(_sizeOptions.ToArray())
        ' Matching ignores case, so a saved value of "AUTO" selects the fourth entry. A value
        ' matching no option gives -1 and falls back to index 0.
        Dim sizeIdx = _sizeOptions.FindIndex(Function(o) o.Value.Equals(_userSettings.AIImageSize, StringComparison.OrdinalIgnoreCase))
        _cboSize.SelectedIndex = If(sizeIdx >= 0, sizeIdx, 0) ' default: 1024 x 1024
        ' The handler is attached only after the initial selection is set, so building the form
        ' does not run OnImageSizeChanged and re-save the settings.
        AddHandler _cboSize.SelectedIndexChanged, AddressOf OnImageSizeChanged


        Dim lbl2 = New Label() With {.Text = Localization.Loc.T("AIRenderingForm_Lbl_Prompt"), .Font = New Font("Segoe UI", 9F, FontStyle.Bold),
                                     .ForeColor = Color.LightGray, .Location = New Point(8, 160), .AutoSize = True}
        _txtPrompt = New TextBox() With {.Location = New Point(8, 180), .Size = New Size(664, 60),
                                         .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
                                         .Multiline = True,
                                         .BackColor = Color.FromArgb(35, 35, 50), .ForeColor = Color.White,
                                         .BorderStyle = BorderStyle.FixedSingle}
        _btnGenera = New Button() With {.Text = Localization.Loc.T("AIRenderingForm_Btn_Genera"), .Location = New Point(8, 248), .Size = New Size(120, 32),
                                        .Anchor = AnchorStyles.Top Or AnchorStyles.Left, .FlatStyle = FlatStyle.Flat}
        AddHandler _btnGenera.Click, AddressOf OnGenera
        _lblStatus = New Label() With {.Text = "", .Font = New Font("Segoe UI", 9F, FontStyle.Italic),
                                       .ForeColor = Color.Yellow, .Location = New Point(136, 254), .AutoSize = True}
        _picResult = New PictureBox() With {.Location = New Point(8, 288), .Size = New Size(664, 360),
                                            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right,
                                            .BackColor = Color.FromArgb(35, 35, 50),
                                            .BorderStyle = BorderStyle.FixedSingle,
                                            .SizeMode = PictureBoxSizeMode.Zoom}
        ' Starts disabled. OnGenera enables it after the first successful generation.
        _btnSaveImage = New Button() With {.Text = Localization.Loc.T("AIRenderingForm_Btn_SaveImage"), .Location = New Point(8, 660), .Size = New Size(160, 32),
                                           .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left, .FlatStyle = FlatStyle.Flat, .Enabled = False}
        AddHandler _btnSaveImage.Click, AddressOf OnSaveImage

        Controls.AddRange(New Control() {lbl1, _lstImages, _btnAddImages, _btnRemoveImage,
                                         lblPresets, _cboPreset, _btnSavePreset, _btnDeletePreset,
                                         lblSize, _cboSize,
                                         lbl2, _txtPrompt, _btnGenera, _lblStatus, _picResult, _btnSaveImage})

    End Sub


    Private Sub OnAddImages(sender As Object, e As EventArgs)
        ' Items.Contains compares strings exactly, so picking an already listed file adds nothing.
        ' Two paths that differ only in letter case are both kept.
        Using dialog = New OpenFileDialog() With {.Filter = Localization.Loc.T("AIRenderingForm_OpenDlg_Filter"), .Title = Localization.Loc.T("AIRenderingForm_OpenDlg_Title"), .Multiselect = True}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            For Each f In dialog.FileNames
                If Not _lstImages.Items.Contains(f) Then _lstImages.Items.Add(f)
            Next
        End Using
    End Sub

    Private Sub OnImageSizeChanged(sender As Object, e As EventArgs)
        ' Saving on every change keeps the chosen size even if the form is closed without
        ' generating anything.
        If _cboSize.SelectedItem IsNot Nothing Then
            _userSettings.AIImageSize = DirectCast(_cboSize.SelectedItem, AISizeOption).Value
            _userSettings.Save()
        End If
    End Sub

    Private Sub OnRemoveImage(sender As Object, e As EventArgs)
        ' Removes from the last selected index toward the first, so each removal cannot shift an
        ' index still waiting to be removed. With items 1 and 3 selected, removing 1 first would
        ' move the old item 3 to index 2.
        For i = _lstImages.SelectedIndices.Count - 1 To 0 Step -1
            _lstImages.Items.RemoveAt(_lstImages.SelectedIndices(i))
        Next
    End Sub


    Private Sub OnSaveImage(sender As Object, e As EventArgs)
        If _picResult.Image Is Nothing Then
            MessageBox.Show(Localization.Loc.T("AIRenderingForm_Msg_NoImageToSave"), Localization.Loc.T("AIRenderingForm_Title"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Using dlg = New SaveFileDialog() With {
        .Filter = "PNG|*.png|JPEG|*.jpg",
        .Title = Localization.Loc.T("AIRenderingForm_SaveDlg_Title"),
        .FileName = "Rendering.png"}
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            ' Only an extension of ".jpg", in any letter case, selects JPEG. ".jpeg" or any other
            ' extension is written as PNG data under the chosen name.
            Dim fmt = If(Path.GetExtension(dlg.FileName).ToLowerInvariant() = ".jpg",
                     System.Drawing.Imaging.ImageFormat.Jpeg,
                     System.Drawing.Imaging.ImageFormat.Png)
            Try
                _picResult.Image.Save(dlg.FileName, fmt)
            Catch ex As Exception
                MessageBox.Show(Localization.Loc.T("AIRenderingForm_Msg_SaveImageFailed", ex.Message), Localization.Loc.T("AIRenderingForm_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub


    ''' <summary>
    ''' Every Preset element at any depth in the document becomes one preset, with its name taken
    ''' from the name attribute and its text from the element's inner text. Elements with a missing
    ''' or empty name are dropped.
    ''' </summary>
    Private Sub LoadPresets()
        _presets.Clear()
        If Not File.Exists(_presetsFile) Then Return
        ' Any read or parse error leaves the list empty, or holding the presets read before the
        ' error. SavePresets then reports the error instead of rewriting the file from that list.
        Try
            Dim doc As New Xml.XmlDocument()
            doc.Load(_presetsFile)
            For Each node As Xml.XmlElement In doc.SelectNodes("//Preset")
                Dim p As New AIPromptPreset() With {
                .Name = node.GetAttribute("name"),
                .PromptText = node.InnerText
            }
                If Not String.IsNullOrEmpty(p.Name) Then _presets.Add(p)
            Next
        Catch ex As Exception
            _presetsLoadError = ex
        End Try
    End Sub

    ''' <summary>
    ''' Builds a fresh document from _presets and overwrites the file, so after a successful save
    ''' the file holds exactly the list in memory. The load-error check throws before any file
    ''' access, and that case, like any write failure, lands in the same warning box. The in-memory
    ''' change is still kept and appears in the combo even though it was not written.
    ''' </summary>
    Private Sub SavePresets()
        Try
            If _presetsLoadError IsNot Nothing Then Throw New IOException(_presetsLoadError.Message, _presetsLoadError)
            Dim dir = Path.GetDirectoryName(_presetsFile)
            If Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
            Dim doc As New Xml.XmlDocument()
            Dim root As Xml.XmlElement = doc.CreateElement("AIRenderingPresets")
            doc.AppendChild(root)
            For Each p In _presets
                Dim node As Xml.XmlElement = doc.CreateElement("Preset")
                node.SetAttribute("name", p.Name)
                node.InnerText = p.PromptText
                root.AppendChild(node)
            Next
            doc.Save(_presetsFile)
        Catch ex As Exception
            MessageBox.Show(Localization.Loc.T("AIRenderingForm_Msg_SavePresetFailed", ex.Message), Localization.Loc.T("AIRenderingForm_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub


    ''' <summary>
    ''' The handler is detached while the items are replaced, so clearing and refilling cannot run
    ''' OnPresetSelected and overwrite the prompt. Afterwards nothing is selected until a caller
    ''' sets SelectedIndex.
    ''' </summary>
    Private Sub RefreshPresetCombo()
        RemoveHandler _cboPreset.SelectedIndexChanged, AddressOf OnPresetSelected
        _cboPreset.Items.Clear()
        For Each p In _presets
            _cboPreset.Items.Add(p.Name)
        Next
        AddHandler _cboPreset.SelectedIndexChanged, AddressOf OnPresetSelected
    End Sub

    Private Sub OnPresetSelected(sender As Object, e As EventArgs)
        ' The bounds check skips indexes with no matching preset, such as -1 when the selection is
        ' cleared. A valid selection replaces the whole prompt text.
        If _cboPreset.SelectedIndex >= 0 AndAlso _cboPreset.SelectedIndex < _presets.Count Then
            _txtPrompt.Text = _presets(_cboPreset.SelectedIndex).PromptText
        End If
    End Sub

    ''' <summary>
    ''' The name is matched case-insensitively against existing presets. A match keeps its original
    ''' spelling and position and only gets the new text; any other name is appended at the end.
    ''' With "Exterior" stored, entering "exterior" updates Exterior rather than adding a second
    ''' entry.
    ''' </summary>
    Private Sub OnSavePreset(sender As Object, e As EventArgs)
        Dim defaultName As String = If(_cboPreset.SelectedIndex >= 0, CStr(_cboPreset.SelectedItem), "")
        Dim name = InputBox(Localization.Loc.T("AIRenderingForm_InputDlg_PresetNamePrompt"), Localization.Loc.T("AIRenderingForm_InputDlg_PresetNameTitle"), defaultName)
        ' InputBox returns an empty string when cancelled, so cancelling and entering only blanks
        ' both leave everything unchanged.
        If String.IsNullOrWhiteSpace(name) Then Return
        Dim preset = _presets.Find(Function(p) p.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
        If preset Is Nothing Then
            preset = New AIPromptPreset() With {.Name = name}
            _presets.Add(preset)
        End If
        preset.PromptText = _txtPrompt.Text
        SavePresets()
        RefreshPresetCombo()
        ' Re-selecting the saved preset runs OnPresetSelected, which writes back the same text the
        ' preset was just given.
        _cboPreset.SelectedIndex = _presets.IndexOf(preset)
    End Sub

    Private Sub OnDeletePreset(sender As Object, e As EventArgs)
        If _cboPreset.SelectedIndex < 0 Then Return
        Dim preset = _presets(_cboPreset.SelectedIndex)
        If MessageBox.Show(Localization.Loc.T("AIRenderingForm_Msg_ConfirmDeletePreset", preset.Name),
                       Localization.Loc.T("AIRenderingForm_ConfirmDeletePreset_Title"),
                       MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        ' After removal, RefreshPresetCombo leaves nothing selected, while the prompt box keeps
        ' the deleted preset's text.
        _presets.RemoveAt(_cboPreset.SelectedIndex)
        SavePresets()
        RefreshPresetCombo()
    End Sub

    ''' <summary>
    ''' As an Async Sub, this handler keeps the UI thread responsive while the request is awaited.
    ''' The Generate, Add and Remove buttons are disabled for the duration and re-enabled in
    ''' Finally, whether the call succeeds or throws.
    ''' </summary>
    Private Async Sub OnGenera(sender As Object, e As EventArgs)
        If _lstImages.Items.Count = 0 Then
            MessageBox.Show(Localization.Loc.T("AIRenderingForm_Msg_NoImage"), Localization.Loc.T("AIRenderingForm_Title"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        If String.IsNullOrWhiteSpace(Drawing.AppSettings.OpenAiApiKey) Then
            MessageBox.Show(Localization.Loc.T("AIRenderingForm_Msg_NoApiKey"), Localization.Loc.T("AIRenderingForm_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' The paths are copied before the await, so the request works from the list as it stood
        ' when Generate was clicked.
        Dim imagePaths As New List(Of String)
        For Each item In _lstImages.Items
            imagePaths.Add(CStr(item))
        Next

        _btnGenera.Enabled = False
        _btnAddImages.Enabled = False
        _btnRemoveImage.Enabled = False
        UseWaitCursor = True
        _lblStatus.Text = Localization.Loc.T("AIRenderingForm_Status_Generating")

        Try
            Dim client As New OpenAIImage(Drawing.AppSettings.OpenAiApiKey)
            ' BuildUI always leaves the size combo with a selection and the user cannot clear it,
            ' so this cast yields one of the four _sizeOptions values.
            Dim selectedSize = DirectCast(_cboSize.SelectedItem, AISizeOption).Value
            Dim img As Bitmap = Await client.GenerateRenderingAsync(_txtPrompt.Text, imagePaths, selectedSize, "high")
            ' The new bitmap is shown before the previous one is disposed, so the PictureBox is
            ' never left pointing at a disposed image.
            Dim oldImage = _picResult.Image
            _picResult.Image = img
            If oldImage IsNot Nothing Then oldImage.Dispose()
            _btnSaveImage.Enabled = True
            _lblStatus.Text = ""
        Catch ex As Exception
            ' On failure, the previous image and the Save button's state stay as they were, and
            ' the exception message appears in a box with no caption.
            _lblStatus.Text = ""
            MessageBox.Show(ex.Message)
        Finally
            _btnGenera.Enabled = True
            _btnAddImages.Enabled = True
            _btnRemoveImage.Enabled = True
            UseWaitCursor = False
        End Try
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' The last generated bitmap is detached from the PictureBox and disposed when the form
        ' closes, so its memory is freed then rather than whenever the garbage collector runs.
        Dim oldImage = _picResult.Image
        _picResult.Image = Nothing
        If oldImage IsNot Nothing Then oldImage.Dispose()
        MyBase.OnFormClosed(e)
    End Sub


End Class
End Namespace
