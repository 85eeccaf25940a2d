Imports System.Drawing
Imports System.Windows.Forms
Imports MiniCAD.Drawing

Namespace MiniCAD.Forms

    ''' <summary>
    ''' === Forms\DimensionStyleDialog.vb ===
    ''' Dialog per creare, modificare o selezionare le proprietà di uno stile quote.<br/>
    ''' Output: <see cref="ChosenStyle"/> contiene lo stile configurato dall'utente.
    ''' </summary>
    Friend Class DimensionStyleDialog
        Inherits Form

        ' ─── Risultato pubblico ───────────────────────────────────────────
        Public ReadOnly Property [ChosenStyle] As DimensionStyle
            Get
                Return _result
            End Get
        End Property
        Private _result As DimensionStyle

        ' ─── Controls (visibili dal codice) ───────────────────────────────
        Private _cboPreset As ComboBox              ' combo per selezione preset
        Private _cboType As ComboBox
        Private _cboFont As ComboBox
        Private _chkBold As CheckBox
        Private _chkItalic As CheckBox
        Private _btnColor As Button                 ' pulsante per scegliere il colore del testo
        Private _btnLineColor As Button             ' pulsante per scegliere il colore delle linee
        Private _nudTextH As NumericUpDown
        Private _nudArrow As NumericUpDown
        Private _nudGap As NumericUpDown
        Private _nudOvershoot As NumericUpDown
        Private _cboLayer As ComboBox               ' combo per selezionare il layer

        ' Colori selezionati in sessione
        Private _textColor As Color = Color.White
        Private _lineColor As Color = Color.White

        ' Unità di misura per conversione
        Private _units As DrawingUnits
        Private _layers As Dictionary(Of String, LayerInfo)

        ' ─── Palette colori coerenti con le palette del progetto ──────────
        Private Shared ReadOnly BgDark As Color = Color.FromArgb(40, 40, 55)    ' sfondo form principale
        Private Shared ReadOnly BgMid As Color = Color.FromArgb(50, 50, 68)    ' sfondo pulsanti
        Private Shared ReadOnly BgCtrl As Color = Color.FromArgb(55, 55, 72)    ' sfondo controlli
        Private Shared ReadOnly BorderCol As Color = Color.FromArgb(80, 80, 105)  ' bordo generico
        Private Shared ReadOnly FgMain As Color = Color.White                     ' testo principale
        Private Shared ReadOnly FgSub As Color = Color.LightGray                  ' testo secondario
        Private Shared ReadOnly AccentBlue As Color = Color.FromArgb(50, 62, 90)  ' blu accento (pulsanti conferma)

        ' ─── Costruttore ──────────────────────────────────────────────────
        ''' <summary>
        ''' Inizializza la finestra di dialogo per la modifica degli stili quota.
        ''' Imposta il titolo, la dimensione e costruisce l'interfaccia.
        ''' </summary>
        Public Sub New(ByVal units As DrawingUnits, ByVal layers As Dictionary(Of String, LayerInfo))
            _units = units
            _layers = layers
            Text = Localization.Loc.T("DimensionStyleDialog_Title")
            Size = New Size(450, 430)
            MinimumSize = New Size(420, 405)
            FormBorderStyle = FormBorderStyle.SizableToolWindow
            StartPosition = FormStartPosition.CenterParent
            BackColor = BgDark
            ForeColor = FgMain
            BuildUI()
            ' This must follow BuildUI because it writes into the controls BuildUI creates.
            LoadFromCurrent()
        End Sub

        ' ─── Costruzione UI con layout coerente ───────────────────────────
        ''' <summary>
        ''' Costruisce l'interfaccia utente della finestra dialogo.
        ''' Include sezioni per il controllo del layout, selezione preset,
        ''' tipo di quota, font, dimensioni e layer.
        ''' </summary>
        Private Sub BuildUI()
            Dim y As Integer = 10

            ' ── Sezione: Preset ──────────────────────────────────────
            ' Crea una combobox per gestire i preset salvati
            AddLabel(Localization.Loc.T("DimensionStyleDialog_Lbl_Preset"), 10, y)
            ' This is the only editable combo, so the user can type a new preset name. The others
            ' are DropDownList and accept only listed items.
            _cboPreset = New ComboBox() With {
                .Location = New Point(68, y - 1), .Width = 188,
                .DropDownStyle = ComboBoxStyle.DropDown,
                .BackColor = BgCtrl, .ForeColor = FgMain}
            StyleCombo(_cboPreset)
            Controls.Add(_cboPreset)

            ' Pulsanti rapidi per salvare ed eliminare i preset memorizzati
            Dim btnSave As New Button() With {
                .Text = Localization.Loc.T("Common_Save"), .Location = New Point(264, y - 1), .Width = 70, .Height = 24}
            Dim btnDel As New Button() With {
                .Text = Localization.Loc.T("Common_Delete"), .Location = New Point(340, y - 1), .Width = 70, .Height = 24}
            StyleBtn(btnSave) : StyleBtn(btnDel)
            AddHandler btnSave.Click, AddressOf OnSavePreset
            AddHandler btnDel.Click, AddressOf OnDeletePreset
            Controls.Add(btnSave) : Controls.Add(btnDel)
            y += 34

            ' ── Separatore ───────────────────────────────────────────
            ' Aggiunge una linea di separazione tra le sezioni
            AddSeparator(y) : y += 14

            ' ── Sezione: Tipo quota ──────────────────────────────────
            ' Consente di scegliere il tipo di misurazione (allineata, lineare, ecc.)
            AddLabel(Localization.Loc.T("DimensionStyleDialog_Lbl_DimType"), 10, y)
            _cboType = New ComboBox() With {
                .Location = New Point(100, y - 1), .Width = 220,
                .DropDownStyle = ComboBoxStyle.DropDownList,
                .BackColor = BgCtrl, .ForeColor = FgMain}
            StyleCombo(_cboType)
            _cboType.Items.AddRange(New Object() {
                Localization.Loc.T("DimensionStyleDialog_Type_Aligned"),
                Localization.Loc.T("DimensionStyleDialog_Type_Linear"),
                Localization.Loc.T("DimensionStyleDialog_Type_Angular"),
                Localization.Loc.T("DimensionStyleDialog_Type_Diameter")
            })
            _cboType.SelectedIndex = 0
            Controls.Add(_cboType)
            y += 34
            AddSeparator(y) : y += 14

            ' ── Sezione: Font ────────────────────────────────────────
            ' Permette di configurare il tipo di carattere, il peso e lo stile
            AddLabel(Localization.Loc.T("DimensionStyleDialog_Lbl_Font"), 10, y, True)
            y += 22
            AddLabel(Localization.Loc.T("DimensionStyleDialog_Lbl_Family"), 10, y)
            _cboFont = New ComboBox() With {
                .Location = New Point(80, y - 1), .Width = 160,
                .DropDownStyle = ComboBoxStyle.DropDownList,
                .BackColor = BgCtrl, .ForeColor = FgMain}
            StyleCombo(_cboFont)
            PopulateFonts()
            Controls.Add(_cboFont)

            _chkBold = New CheckBox() With {
                .Text = Localization.Loc.T("DimensionStyleDialog_Chk_Bold"), .Location = New Point(250, y), .Width = 80,
                .BackColor = BgDark, .ForeColor = FgMain, .AutoSize = True}
            _chkItalic = New CheckBox() With {
                .Text = Localization.Loc.T("DimensionStyleDialog_Chk_Italic"), .Location = New Point(335, y), .Width = 80,
                .BackColor = BgDark, .ForeColor = FgMain, .AutoSize = True}
            Controls.Add(_chkBold) : Controls.Add(_chkItalic)
            y += 30

            ' Pulsante semplice + colore preview integrato nei pulsanti
            AddLabel(Localization.Loc.T("DimensionStyleDialog_Lbl_TextColor"), 10, y)
            _btnColor = New Button() With {
                .Location = New Point(100, y - 2), .Width = 54, .Height = 22,
                .FlatStyle = FlatStyle.Flat}
            _btnColor.FlatAppearance.BorderColor = BorderCol
            AddHandler _btnColor.Click, AddressOf OnPickColor
            Controls.Add(_btnColor)
            UpdateColorButton()

            AddLabel(Localization.Loc.T("DimensionStyleDialog_Lbl_LineColor"), 168, y)
            _btnLineColor = New Button() With {
                .Location = New Point(268, y - 2), .Width = 54, .Height = 22,
                .FlatStyle = FlatStyle.Flat}
            _btnLineColor.FlatAppearance.BorderColor = BorderCol
            AddHandler _btnLineColor.Click, AddressOf OnPickLineColor
            Controls.Add(_btnLineColor)
            UpdateLineColorButton()
            y += 36 : AddSeparator(y) : y += 14

            ' ── Sezione: Dimensioni con unità corrente ───────────────
            ' Implementa nud per le misure relative ai testi e alle linee
            Const nudInc As Double = 0.1
            Dim sym As String = UnitsSystem.UnitSymbol(_units)

            AddLabel(Localization.Loc.T("DimensionStyleDialog_Lbl_Measures", sym), 10, y, True)
            y += 22
            AddLabel(Localization.Loc.T("DimensionStyleDialog_Lbl_TextHeight"), 10, y)
            ' Limits are defined in millimetres (0.1 to 300) and converted to the drawing's units,
            ' so the range covers the same physical size in any unit.
            _nudTextH = MakeNud(90, y,
                UnitsSystem.FromInternalMm(0.1, _units),
                UnitsSystem.FromInternalMm(300.0, _units),
                UnitsSystem.FromInternalMm(nudInc, _units))

            AddLabel(Localization.Loc.T("DimensionStyleDialog_Lbl_Arrows"), 210, y)
            _nudArrow = MakeNud(268, y,
                UnitsSystem.FromInternalMm(0.1, _units),
                UnitsSystem.FromInternalMm(300.0, _units),
                UnitsSystem.FromInternalMm(nudInc, _units))
            y += 30

            AddLabel(Localization.Loc.T("DimensionStyleDialog_Lbl_ExtLineGap"), 10, y)
            ' Gap and overshoot may be zero, unlike text height and arrow size. Both step by 0.5
            ' mm converted to current units.
            _nudGap = MakeNud(90, y,
                0, UnitsSystem.FromInternalMm(20.0, _units),
                UnitsSystem.FromInternalMm(0.5, _units))

            AddLabel(Localization.Loc.T("DimensionStyleDialog_Lbl_Overshoot"), 210, y)
            _nudOvershoot = MakeNud(268, y,
                0, UnitsSystem.FromInternalMm(20.0, _units),
                UnitsSystem.FromInternalMm(0.5, _units))
            y += 36 : AddSeparator(y) : y += 14

            ' ── Sezione: Layer ───────────────────────────────────────
            ' Campo per definire il layer su cui lo stile viene applicato
            AddLabel(Localization.Loc.T("DimensionStyleDialog_Lbl_Layer"), 10, y)
            _cboLayer = New ComboBox() With {
                .Location = New Point(100, y - 1), .Width = 220,
                .DropDownStyle = ComboBoxStyle.DropDownList,
                .BackColor = BgCtrl, .ForeColor = FgMain}
            StyleCombo(_cboLayer)
            PopulateLayers()
            Controls.Add(_cboLayer)
            y += 40

            ' ── Pulsanti conferma / annulla ──────────────────────────
            Dim btnOk As New Button() With {
                .Text = Localization.Loc.T("Common_OK"), .Location = New Point(250, y), .Width = 80, .Height = 28,
                .DialogResult = DialogResult.OK}
            Dim btnCancel As New Button() With {
                .Text = Localization.Loc.T("Common_Cancel"), .Location = New Point(338, y), .Width = 80, .Height = 28,
                .DialogResult = DialogResult.Cancel}
            StyleBtn(btnOk) : StyleBtn(btnCancel)
            btnOk.BackColor = AccentBlue
            Controls.Add(btnOk) : Controls.Add(btnCancel)
            ' Enter triggers OK, including its Click handler, and Esc triggers Cancel.
            AcceptButton = btnOk : CancelButton = btnCancel
            AddHandler btnOk.Click, AddressOf OnOk

            RefreshPresetList()
        End Sub

        Private Sub PopulateFonts()
            ' Font popolari per quote tecniche
            Dim fonts() As String = {"Arial", "Arial Narrow", "Calibri", "Cambria",
            "Comic Sans MS", "Consolas", "Courier New", "Georgia",
            "Segoe UI", "Tahoma", "Times New Roman", "Trebuchet MS", "Verdana"}
            For Each font As String In fonts
                _cboFont.Items.Add(font)
            Next
            If _cboFont.Items.Count > 0 Then
                _cboFont.SelectedIndex = 0
            End If
        End Sub

        Private Sub PopulateLayers()
            For Each layer As LayerInfo In _layers.Values
                _cboLayer.Items.Add(layer.Name)
            Next

            ' Se non ci sono layer, aggiungi almeno il default
            If _cboLayer.Items.Count = 0 Then
                ' This fallback name is the same one BuildStyleFromUI uses when no layer is
                ' selected.
                _cboLayer.Items.Add("Quote")
            End If
        End Sub

        Private Sub SelectLayerInCombo(ByVal name As String)
            ' Seleziona il layer corrispondente nel ComboBox
            Dim idx As Integer = _cboLayer.FindStringExact(name)
            ' A layer missing from the list falls back to the first item. Index 0 always exists
            ' because PopulateLayers adds at least one entry.
            _cboLayer.SelectedIndex = If(idx >= 0, idx, 0)
        End Sub

        ' ─── Caricamento stile corrente ───────────────────────────────────
        Private Sub LoadFromCurrent()
            ' Carica lo stile corrente nella UI
            Dim s As DimensionStyle = DimensionStyleManager.Current
            ' The enum value is used as the list index, so DimensionType order must match the
            ' items added in BuildUI (Aligned, Linear, Angular, Diameter). A value outside 0 to 3
            ' makes SelectedIndex throw.
            _cboType.SelectedIndex = CInt(s.DimType)
            Dim idx = _cboFont.FindStringExact(s.FontFamily)
            ' A font not in the fixed list falls back to index 0, which is Arial, matching the
            ' fallback in BuildStyleFromUI.
            _cboFont.SelectedIndex = If(idx >= 0, idx, 0)
            _chkBold.Checked = s.FontBold
            _chkItalic.Checked = s.FontItalic
            ' FromArgb(Integer) keeps the stored alpha as well as RGB, so the colour round-trips
            ' exactly through ToArgb in BuildStyleFromUI.
            _textColor = Color.FromArgb(s.TextColorArgb)
            UpdateColorButton()
            _lineColor = Color.FromArgb(s.LineColorArgb)
            UpdateLineColorButton()
            ' Valori nud: stile è in mm, UI in unità correnti
            Dim uTH As Double = UnitsSystem.FromInternalMm(s.TextHeight, _units)
            Dim uAZ As Double = UnitsSystem.FromInternalMm(s.ArrowSize, _units)
            Dim uEG As Double = UnitsSystem.FromInternalMm(s.ExtLineGap, _units)
            Dim uEO As Double = UnitsSystem.FromInternalMm(s.ExtLineOvershoot, _units)
            ' Setting NumericUpDown.Value outside Minimum/Maximum throws, so each converted value
            ' is clamped first. In millimetres, a stored text height of 500 is shown as 300 and a
            ' gap of -1 as 0.
            _nudTextH.Value = CDec(Math.Max(CDbl(_nudTextH.Minimum), Math.Min(CDbl(_nudTextH.Maximum), uTH)))
            _nudArrow.Value = CDec(Math.Max(CDbl(_nudArrow.Minimum), Math.Min(CDbl(_nudArrow.Maximum), uAZ)))
            _nudGap.Value = CDec(Math.Max(CDbl(_nudGap.Minimum), Math.Min(CDbl(_nudGap.Maximum), uEG)))
            _nudOvershoot.Value = CDec(Math.Max(CDbl(_nudOvershoot.Minimum), Math.Min(CDbl(_nudOvershoot.Maximum), uEO)))
            SelectLayerInCombo(s.Layer)
        End Sub

        ' ─── Costruisce oggetto DimensionStyle dalla UI ───────────────────
        Private Function BuildStyleFromUI() As DimensionStyle
            ' Costruisce oggetto DimensionStyle dalla UI
            Dim s As New DimensionStyle()
            ' The trimmed combo text becomes the style name, so surrounding spaces never reach a
            ' saved preset.
            s.Name = _cboPreset.Text.Trim()
            If String.IsNullOrWhiteSpace(s.Name) Then s.Name = "Standard"
            ' This is the reverse of the index mapping in LoadFromCurrent, and it depends on the
            ' same item order.
            s.DimType = CType(_cboType.SelectedIndex, DimensionType)
            s.FontFamily = If(_cboFont.SelectedItem IsNot Nothing, _cboFont.SelectedItem.ToString(), "Arial")
            s.FontBold = _chkBold.Checked
            s.FontItalic = _chkItalic.Checked
            s.TextColorArgb = _textColor.ToArgb()
            s.LineColorArgb = _lineColor.ToArgb()
            ' Misure: UI in unità correnti, stile sempre in mm
            s.TextHeight = UnitsSystem.ToInternalMm(CDbl(_nudTextH.Value), _units)
            s.ArrowSize = UnitsSystem.ToInternalMm(CDbl(_nudArrow.Value), _units)
            s.ExtLineGap = UnitsSystem.ToInternalMm(CDbl(_nudGap.Value), _units)
            s.ExtLineOvershoot = UnitsSystem.ToInternalMm(CDbl(_nudOvershoot.Value), _units)
            ' Layer
            s.Layer = If(_cboLayer.SelectedItem IsNot Nothing, _cboLayer.SelectedItem.ToString(), "Quote")
            Return s
        End Function

        ' ─── Gestione preset ──────────────────────────────────────────────
        Private Sub RefreshPresetList()
            ' Items.Clear can reset the edit text, so the typed preset name is saved here and put
            ' back after the list is rebuilt.
            Dim cur As String = _cboPreset.Text
            _cboPreset.Items.Clear()
            For Each s As DimensionStyle In DimensionStyleManager.Presets
                _cboPreset.Items.Add(s.Name)
            Next
            _cboPreset.Text = cur
            ' Each call adds another SelectedIndexChanged handler, so callers detach it first (as
            ' the save and delete handlers do) to keep exactly one subscription. The first call,
            ' from BuildUI, attaches it only after every control it writes to exists.
            AddHandler _cboPreset.SelectedIndexChanged, AddressOf OnPresetSelected
        End Sub

        Private Sub OnPresetSelected(ByVal sender As Object, ByVal e As EventArgs)
            ' Carica il preset selezionato nella UI (se esiste)
            Dim name As String = _cboPreset.Text
            ' The match is exact and case-sensitive on the untrimmed text. When nothing matches,
            ' all fields keep their current values.
            Dim style = DimensionStyleManager.Presets.FirstOrDefault(Function(x) x.Name = name)
            If style IsNot Nothing Then
                _cboType.SelectedIndex = CInt(style.DimType)
                Dim idx = _cboFont.FindStringExact(style.FontFamily)
                _cboFont.SelectedIndex = If(idx >= 0, idx, 0)
                _chkBold.Checked = style.FontBold
                _chkItalic.Checked = style.FontItalic
                _textColor = Color.FromArgb(style.TextColorArgb)
                UpdateColorButton()
                _lineColor = Color.FromArgb(style.LineColorArgb)
                UpdateLineColorButton()
                ' Valori nud: stile è in mm, UI in unità correnti
                Dim uTH As Double = UnitsSystem.FromInternalMm(style.TextHeight, _units)
                Dim uAZ As Double = UnitsSystem.FromInternalMm(style.ArrowSize, _units)
                Dim uEG As Double = UnitsSystem.FromInternalMm(style.ExtLineGap, _units)
                Dim uEO As Double = UnitsSystem.FromInternalMm(style.ExtLineOvershoot, _units)
                ' Same clamp as in LoadFromCurrent, so a preset saved with out-of-range sizes
                ' still loads.
                _nudTextH.Value = CDec(Math.Max(CDbl(_nudTextH.Minimum), Math.Min(CDbl(_nudTextH.Maximum), uTH)))
                _nudArrow.Value = CDec(Math.Max(CDbl(_nudArrow.Minimum), Math.Min(CDbl(_nudArrow.Maximum), uAZ)))
                _nudGap.Value = CDec(Math.Max(CDbl(_nudGap.Minimum), Math.Min(CDbl(_nudGap.Maximum), uEG)))
                _nudOvershoot.Value = CDec(Math.Max(CDbl(_nudOvershoot.Minimum), Math.Min(CDbl(_nudOvershoot.Maximum), uEO)))
                SelectLayerInCombo(style.Layer)
            End If
        End Sub

        ''' <summary>Salva il preset corrente con nome preso dalla combo.</summary>
        Private Sub OnSavePreset(ByVal sender As Object, ByVal e As EventArgs)
            ' Salva il preset corrente con nome preso dalla combo
            Dim s As DimensionStyle = BuildStyleFromUI()
            ' An empty combo text has already become "Standard" in BuildStyleFromUI, so both cases
            ' mean "no name given" and the user is prompted. A preset therefore can't be saved as
            ' "Standard" straight from the combo.
            If String.IsNullOrWhiteSpace(s.Name) OrElse s.Name = "Standard" Then
                Dim nome As String = InputBox(Localization.Loc.T("DimensionStyleDialog_Input_PresetName"), Localization.Loc.T("DimensionStyleDialog_Input_SavePresetTitle"), Localization.Loc.T("DimensionStyleDialog_Input_DefaultStyleName"))
                ' InputBox returns an empty string on Cancel, so nothing is saved.
                If String.IsNullOrWhiteSpace(nome) Then Return
                s.Name = nome.Trim()
            End If
            DimensionStyleManager.SavePreset(s)
            RemoveHandler _cboPreset.SelectedIndexChanged, AddressOf OnPresetSelected
            RefreshPresetList()
            ' The saved name is shown again after the rebuild cleared and restored the previous
            ' text.
            _cboPreset.Text = s.Name
        End Sub

        Private Sub OnDeletePreset(ByVal sender As Object, ByVal e As EventArgs)
            ' Cancella il preset corrente
            Dim nome As String = _cboPreset.Text.Trim()
            ' A blank name has no preset to delete, so no confirmation is shown.
            If String.IsNullOrWhiteSpace(nome) Then Return
            Dim res = MessageBox.Show(
                Localization.Loc.T("DimensionStyleDialog_Msg_ConfirmDeletePreset", nome), Localization.Loc.T("Common_Confirmation"),
                MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If res = DialogResult.Yes Then
                DimensionStyleManager.DeletePreset(nome)
                RemoveHandler _cboPreset.SelectedIndexChanged, AddressOf OnPresetSelected
                RefreshPresetList()
                ' After a delete the name is cleared, so the next save prompts for a new one.
                _cboPreset.Text = ""
            End If

        End Sub

        ' ─── Colore testo ─────────────────────────────────────────────────
        ''' <summary>
        ''' Apre una finestra di selezione colore per modificare il colore del testo
        ''' associato allo stile delle quote.
        ''' </summary>
        Private Sub OnPickColor(ByVal sender As Object, ByVal e As EventArgs)
            ' The picker starts from the current colour, and only OK changes it. Cancel leaves the
            ' previous colour untouched.
            Using dlg As New ColorDialog() With {.Color = _textColor, .FullOpen = True}
                If dlg.ShowDialog(Me) = DialogResult.OK Then
                    _textColor = dlg.Color
                    UpdateColorButton()
                End If
            End Using
        End Sub

        Private Sub OnPickLineColor(ByVal sender As Object, ByVal e As EventArgs)
            ' Same behaviour as the text colour picker, applied to the line colour.
            Using dlg As New ColorDialog() With {.Color = _lineColor, .FullOpen = True}
                If dlg.ShowDialog(Me) = DialogResult.OK Then
                    _lineColor = dlg.Color
                    UpdateLineColorButton()
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Gestisce l’azione finale: costruisce lo stile, lo salva e lo applica.
        ''' </summary>
        Private Sub OnOk(ByVal sender As Object, ByVal e As EventArgs)
            ' Salva stile e lo applica subito
            _result = BuildStyleFromUI()
            ' The style is applied before being persisted, so the stored state reflects the style
            ' now in use.
            DimensionStyleManager.ApplyCurrent(_result)
            DimensionStyleManager.Persist()
        End Sub

        ''' <summary>
        ''' Aggiorna l’estetica del pulsante colore in base al colore selezionato.
        ''' Cambia sfondo e luminosità del testo per garantire buona leggibilità.
        ''' </summary>
        Private Sub UpdateColorButton()
            _btnColor.BackColor = _textColor
            ' Perceived brightness uses the weights 299/587/114 with integer division by 1000 to
            ' pick readable glyph colour. Yellow (255,255,0) gives 225, so black is used. Grey 128
            ' gives 128, which is not above the threshold, so white is used.
            _btnColor.ForeColor = If((CInt(_textColor.R) * 299 + CInt(_textColor.G) * 587 + CInt(_textColor.B) * 114) \ 1000 > 128,
                                         Color.Black, Color.White)
            _btnColor.Text = "■"
        End Sub

        Private Sub UpdateLineColorButton()
            _btnLineColor.BackColor = _lineColor
            ' Same brightness test as UpdateColorButton.
            _btnLineColor.ForeColor = If((CInt(_lineColor.R) * 299 + CInt(_lineColor.G) * 587 + CInt(_lineColor.B) * 114) \ 1000 > 128,
                                         Color.Black, Color.White)
            _btnLineColor.Text = "■"
        End Sub

        ''' <summary>
        ''' Crea un’etichetta con stile coerente.
        ''' </summary>
        Private Sub AddLabel(ByVal text As String, ByVal x As Integer, ByVal y As Integer,
                             Optional ByVal bold As Boolean = False)
            ' Crea labels con uno stile coerente
            Dim lbl As New Label() With {
                .Text = text, .Location = New Point(x, y + 3),
                .AutoSize = True, .ForeColor = FgSub, .BackColor = BgDark}
            ' A new Font is built from the label's existing one, so only the weight changes and
            ' the family and size are kept.
            If bold Then lbl.Font = New Font(lbl.Font, FontStyle.Bold)
            Controls.Add(lbl)
        End Sub

        ''' <summary>
        ''' Aggiunge una linea orizzontale di separazione tra sezioni.
        ''' </summary>
        Private Sub AddSeparator(ByVal y As Integer)
            ' The width is taken from the client area at build time. Anchoring left and right then
            ' stretches the line when the form is resized.
            Dim sep As New Panel() With {
                .Location = New Point(8, y), .Width = Me.ClientSize.Width - 16, .Height = 1,
                .BackColor = BorderCol,
                .Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top}
            Controls.Add(sep)
        End Sub

        ''' <summary>
        ''' Crea e restituisce un NumericUpDown con stile coerente.
        ''' </summary>
        Private Function MakeNud(ByVal x As Integer, ByVal y As Integer,
                                 ByVal minVal As Double, ByVal maxVal As Double,
                                 ByVal increment As Double) As NumericUpDown
            ' Four decimal places keep small millimetre limits visible once converted to larger
            ' units. Value starts at the minimum and is overwritten when the current style loads.
            Dim n As New NumericUpDown() With {
                .Location = New Point(x, y - 2), .Width = 75,
                .DecimalPlaces = 4, .Minimum = CDec(minVal), .Maximum = CDec(maxVal),
                .Increment = CDec(increment), .Value = CDec(minVal),
                .BackColor = BgCtrl, .ForeColor = FgMain}
            Controls.Add(n) : Return n
        End Function

        ''' <summary>
        ''' Applica uno stile omogeneo ai pulsanti della finestra.
        ''' </summary>
        Private Sub StyleBtn(ByVal b As Button)
            ' Stile coerente per qualsiasi pulsante
            b.BackColor = BgMid : b.ForeColor = FgMain
            b.FlatStyle = FlatStyle.Flat : b.FlatAppearance.BorderColor = BorderCol
        End Sub

        ''' <summary>
        ''' Applica lo stile comune alle ComboBox.
        ''' </summary>
        Private Sub StyleCombo(ByVal c As ComboBox)
            c.BackColor = BgCtrl : c.ForeColor = FgMain : c.FlatStyle = FlatStyle.Flat
        End Sub

    End Class

End Namespace
