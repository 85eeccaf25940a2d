' Modal print-setup dialog. It collects the print origin, scale or fit-to-page, printer, paper
' size and orientation, and exposes them as read-only properties. The constructor looks for a
' title-block reference in the document, then BuildUI creates the controls and fills them: first
' LoadDefaults from AppSettings, then PopulatePrinters. The properties are filled only by OnOk,
' which also writes the choices back to AppSettings as the next defaults. The caller should read
' them only after ShowDialog returns OK; after Cancel they keep their initial values.
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D

Imports MiniCAD.Drawing

Namespace MiniCAD.Forms

    ''' <summary>
    ''' Dialog di configurazione stampa.
    ''' Raccoglie: origine disegno, scala, stampante, formato carta, orientamento.
    ''' </summary>
    Friend Class PrintSetupForm

        Inherits Form

        ''' <summary>
        ''' OnOk maps the three origin radio buttons to these values. The title-block option wins
        ''' over the selected area, which wins over the whole drawing.
        ''' </summary>
        Public Enum PrintOrigin
            TuttoDisegno
            AreaSelezionata
            Cartiglio
        End Enum

        ' Scale standard: potenze di 10 x {1, 2, 5}
        Private Shared ReadOnly StandardScales As Integer() = {
    1, 2, 5, 10, 20, 25, 50, 75, 100, 200, 500
}

        ' Formati carta A (mm)
        Private Shared ReadOnly PaperSizesMm As New Dictionary(Of String, SizeF) From {
    {"A4", New SizeF(210, 297)},
    {"A3", New SizeF(297, 420)},
    {"A2", New SizeF(420, 594)},
    {"A1", New SizeF(594, 841)},
    {"A0", New SizeF(841, 1189)}
}

        ' Dati disegno
        Private ReadOnly _document As DrawingDocument
        ''' <summary>
        ''' Set once in the constructor. When it is Nothing, the title-block origin option is
        ''' disabled and its label gets a suffix.
        ''' </summary>
        Private _CartiglioRef As Entities.BlockReference = Nothing

        ' Risultati
        Public ReadOnly Property Origine As PrintOrigin
        Public ReadOnly Property ScalaRatio As Double
        Public ReadOnly Property FitToPage As Boolean
        Public ReadOnly Property PrinterName As String = ""
        ''' <summary>
        ''' Paper width and height in millimetres, always copied in portrait order from
        ''' PaperSizesMm. Orientation is reported separately through Landscape, not by swapping
        ''' these values.
        ''' </summary>
        Public ReadOnly Property PaperWidthMm As Double
        Public ReadOnly Property PaperHeightMm As Double
        Public ReadOnly Property Landscape As Boolean

        Public ReadOnly Property CartiglioRef As Entities.BlockReference
            Get
                Return _CartiglioRef
            End Get
        End Property



        ' ===================================================================
        ' COSTRUTTORE
        ' ===================================================================
        Public Sub New(document As DrawingDocument)
            _document = document
            ' Must run before BuildUI, because BuildUI reads CartiglioRef to enable or disable the
            ' title-block option.
            _CartiglioRef = FindCartiglio(document)

            Text = Localization.Loc.T("PrintSetupForm_Title")
            Size = New Size(420, 560)
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterParent
            MaximizeBox = False
            MinimizeBox = False
            BackColor = Color.FromArgb(40, 40, 55)
            ForeColor = Color.White
            Font = New Font("Segoe UI", 9)

            BuildUI()
        End Sub

        ''' <summary>
        ''' Returns the first BlockReference, in entity order, whose block name starts with
        ''' "CARTIGLIO" ignoring case, so a name such as "cartiglio_a3" also matches. Returns
        ''' Nothing when there is none.
        ''' </summary>
        Private Shared Function FindCartiglio(document As DrawingDocument) As Entities.BlockReference
            For Each ent In document.Entities
                Dim br = TryCast(ent, Entities.BlockReference)
                If br IsNot Nothing AndAlso br.BlockName.StartsWith("CARTIGLIO", StringComparison.OrdinalIgnoreCase) Then
                    Return br
                End If
            Next
            Return Nothing
        End Function

        ' ===================================================================
        ' COSTRUZIONE INTERFACCIA
        ' ===================================================================
        Private Sub BuildUI()
            ' Running vertical offset. Each group advances it by its height plus a 10 px gap
            ' (90+10, 80+10, 200+10), so the buttons land at y = 410.
            Dim y = 10

            ' ── GRUPPO ORIGINE ──────────────────────────────────────────
            Dim grpOrigine = MakeGroup(Localization.Loc.T("PrintSetupForm_Grp_Origine"), y, 90)
            _rbTutto = MakeRadio(Localization.Loc.T("PrintSetupForm_Rb_TuttoDisegno"), 20, True)
            _rbArea = MakeRadio(Localization.Loc.T("PrintSetupForm_Rb_AreaSelezionata"), 45, False)
            _rbCartiglio = MakeRadio(Localization.Loc.T("PrintSetupForm_Rb_LayoutCartiglio"), 70, False)
            _rbCartiglio.Enabled = (CartiglioRef IsNot Nothing)
            If CartiglioRef Is Nothing Then _rbCartiglio.Text &= Localization.Loc.T("PrintSetupForm_Rb_NoCartiglioSuffix")
            grpOrigine.Controls.AddRange({_rbTutto, _rbArea, _rbCartiglio})
            Controls.Add(grpOrigine)
            y += 100

            ' ── GRUPPO SCALA ─────────────────────────────────────────────
            Dim grpScala = MakeGroup(Localization.Loc.T("PrintSetupForm_Grp_Scala"), y, 80)
            Dim lblScala As New Label With {.Text = Localization.Loc.T("PrintSetupForm_Lbl_Scala"), .Location = New Point(15, 28), .AutoSize = True, .ForeColor = Color.White}
            _cboScala = New ComboBox With {.Location = New Point(80, 24), .Width = 100, .DropDownStyle = ComboBoxStyle.DropDownList}
            For Each s In StandardScales
                _cboScala.Items.Add($"1:{s}")
            Next
            _chkFit = New CheckBox With {.Text = Localization.Loc.T("PrintSetupForm_Chk_FitToPage"), .Location = New Point(15, 54), .AutoSize = True, .ForeColor = Color.White}
            ' Fit-to-page makes the fixed scale irrelevant, so the scale list is disabled while
            ' the box is checked.
            AddHandler _chkFit.CheckedChanged, Sub() _cboScala.Enabled = Not _chkFit.Checked
            grpScala.Controls.AddRange({lblScala, _cboScala, _chkFit})
            Controls.Add(grpScala)
            y += 90

            ' ── GRUPPO STAMPANTE / FORMATO ───────────────────────────────
            Dim grpPrinter = MakeGroup(Localization.Loc.T("PrintSetupForm_Grp_Stampante"), y, 200)
            Dim lblPrinter As New Label With {.Text = Localization.Loc.T("PrintSetupForm_Lbl_Stampante"), .Location = New Point(15, 28), .AutoSize = True, .ForeColor = Color.White}
            _cboPrinter = New ComboBox With {.Location = New Point(95, 24), .Width = 280, .DropDownStyle = ComboBoxStyle.DropDownList}
            _chkFilterLarge = New CheckBox With {.Text = Localization.Loc.T("PrintSetupForm_Chk_FilterLarge"), .Location = New Point(15, 54), .AutoSize = True, .ForeColor = Color.White}
            ' Toggling the large-format filter rebuilds the printer list. PopulatePrinters keeps
            ' the current printer if it still passes the filter.
            AddHandler _chkFilterLarge.CheckedChanged, Sub() PopulatePrinters()
            Dim lblPaper As New Label With {.Text = Localization.Loc.T("PrintSetupForm_Lbl_FormatoCarta"), .Location = New Point(15, 84), .AutoSize = True, .ForeColor = Color.White}
            _cboPaperSize = New ComboBox With {.Location = New Point(110, 80), .Width = 100, .DropDownStyle = ComboBoxStyle.DropDownList}
            For Each fmt In PaperSizesMm.Keys
                _cboPaperSize.Items.Add(fmt)
            Next
            Dim lblOrient As New Label With {.Text = Localization.Loc.T("PrintSetupForm_Lbl_Orientamento"), .Location = New Point(15, 114), .AutoSize = True, .ForeColor = Color.White}
            _rbVerticale = New RadioButton With {.Text = Localization.Loc.T("PrintSetupForm_Rb_Verticale"), .Location = New Point(110, 112), .AutoSize = True, .ForeColor = Color.White, .Checked = True}
            _rbOrizzontale = New RadioButton With {.Text = Localization.Loc.T("PrintSetupForm_Rb_Orizzontale"), .Location = New Point(210, 112), .AutoSize = True, .ForeColor = Color.White}
            grpPrinter.Controls.AddRange({lblPrinter, _cboPrinter, _chkFilterLarge, lblPaper, _cboPaperSize, lblOrient, _rbVerticale, _rbOrizzontale})
            Controls.Add(grpPrinter)
            y += 210

            ' ── BOTTONI ───────────────────────────────────────────────────
            _btnOk = New Button With {.Text = Localization.Loc.T("PrintSetupForm_Btn_Stampa"), .Size = New Size(95, 30), .Location = New Point(Width - 215, y),
                                  .FlatStyle = FlatStyle.Flat, .BackColor = Color.FromArgb(55, 95, 145), .ForeColor = Color.White,
                                  .DialogResult = DialogResult.OK}
            _btnCancel = New Button With {.Text = Localization.Loc.T("Common_Cancel"), .Size = New Size(95, 30), .Location = New Point(Width - 110, y),
                                      .FlatStyle = FlatStyle.Flat, .BackColor = Color.FromArgb(80, 55, 55), .ForeColor = Color.White,
                                      .DialogResult = DialogResult.Cancel}
            ' OnOk runs on the Click event, before the dialog closes with OK, so the properties
            ' are filled by the time ShowDialog returns.
            AddHandler _btnOk.Click, AddressOf OnOk
            AcceptButton = _btnOk
            CancelButton = _btnCancel
            Controls.AddRange({_btnOk, _btnCancel})

            ' LoadDefaults must run after every control exists. Checking the filter box in
            ' LoadDefaults can already trigger PopulatePrinters through its handler; the explicit
            ' call that follows then keeps that selection through prevSelection.
            LoadDefaults()
            PopulatePrinters()
        End Sub

        Private Function MakeGroup(title As String, top As Integer, h As Integer) As GroupBox
            Return New GroupBox With {
            .Text = title, .Location = New Point(10, top),
            .Size = New Size(390, h), .ForeColor = Color.LightGray
        }
        End Function

        Private Function MakeRadio(text As String, top As Integer, checked As Boolean) As RadioButton
            Return New RadioButton With {
            .Text = text, .Location = New Point(15, top),
            .AutoSize = True, .ForeColor = Color.White, .Checked = checked
        }
        End Function

        ' ===================================================================
        ' CARICA VALORI DEFAULT DA AppSettings
        ' ===================================================================
        Private Sub LoadDefaults()
            Dim sc As Integer
            ' The stored value is stripped of its "1:" prefix and accepted only if the result is
            ' one of the listed scales. For example, "1:100" selects "1:100", while "1:30" or an
            ' unparsable value falls back to index 6.
            If Integer.TryParse(AppSettings.PrintDefaultScale.Replace("1:", ""), sc) AndAlso _cboScala.Items.Contains($"1:{sc}") Then
                _cboScala.SelectedItem = $"1:{sc}"
            Else
                _cboScala.SelectedIndex = 6   ' 1:50
            End If
            _chkFit.Checked = AppSettings.PrintDefaultFitToPage
            ' Sincronizza Enabled del ComboBox scala con _chkFit.Checked all'init.
            ' L'handler CheckedChanged scatta solo sulle modifiche utente; il caso in cui
            ' AppSettings salvato abbia FitToPage=True richiede impostazione esplicita.
            _cboScala.Enabled = Not _chkFit.Checked

            _chkFilterLarge.Checked = AppSettings.PrintFilterLargeFormat

            ' The paper size always starts at A4; it is not restored from AppSettings.
            _cboPaperSize.SelectedItem = "A4"
        End Sub

        Private Sub PopulatePrinters()
            ' The current selection is captured before Clear, which empties both the items and the
            ' selection.
            Dim prevSelection As String = TryCast(_cboPrinter.SelectedItem, String)  ' Conserva selezione corrente
            _cboPrinter.Items.Clear()
            ' With the filter off, every installed printer is listed. With it on, only printers
            ' that SupportsLargeFormat accepts are listed. If none pass, the list stays empty and
            ' OnOk reports an empty printer name.
            For Each p As String In PrinterSettings.InstalledPrinters
                If (Not _chkFilterLarge.Checked) OrElse SupportsLargeFormat(p) Then
                    _cboPrinter.Items.Add(p)
                End If
            Next
            If _cboPrinter.Items.Count > 0 Then
                Dim savedPrinter As String = AppSettings.PrintDefaultPrinter
                ' Ripristina la selezione precedente se ancora disponibile (es. toggle "Solo grandi formati")
                If Not String.IsNullOrEmpty(prevSelection) AndAlso _cboPrinter.Items.Contains(prevSelection) Then
                    _cboPrinter.SelectedItem = prevSelection
                ElseIf Not String.IsNullOrEmpty(savedPrinter) AndAlso _cboPrinter.Items.Contains(savedPrinter) Then
                    _cboPrinter.SelectedItem = savedPrinter
                Else
                    ' A new PrinterSettings points at the system default printer. That printer is
                    ' used if it is in the filtered list; otherwise the first listed printer is
                    ' used.
                    Dim defaultPrinter As String = New PrinterSettings().PrinterName
                    _cboPrinter.SelectedItem = If(_cboPrinter.Items.Contains(defaultPrinter), defaultPrinter, _cboPrinter.Items(0))
                End If
            End If
        End Sub

        Private Shared Function SupportsLargeFormat(printerName As String) As Boolean
            Try
                ' The whole check sits inside a Try, so a printer whose settings cannot be read is
                ' treated as not supporting large formats.
                Dim ps As New PrinterSettings With {.PrinterName = printerName}

                For Each sz As PaperSize In ps.PaperSizes
                    ' PaperSize dimensions are in hundredths of an inch, so multiplying by
                    ' 25.4/100 gives millimetres. For example, 1654 gives about 420.1 mm.
                    Dim wMm = sz.Width * 25.4 / 100
                    Dim hMm = sz.Height * 25.4 / 100
                    ' Only the longer side is compared, so the paper's orientation does not
                    ' matter. A threshold of 419 rather than 420 lets an A3 long side that
                    ' converts slightly below 420 mm still count.
                    If Math.Max(wMm, hMm) >= 419 Then Return True ' >= A3 (42cm)
                Next
            Catch
            End Try
            Return False
        End Function

        Private Sub OnOk(sender As Object, e As EventArgs)
            _origine = If(_rbCartiglio.Checked, PrintOrigin.Cartiglio,
                      If(_rbArea.Checked, PrintOrigin.AreaSelezionata, PrintOrigin.TuttoDisegno))
            _fitToPage = _chkFit.Checked
            Dim sc As Integer
            ' If no scale is selected, "1:50" is parsed instead. A parse failure leaves sc at 0.
            Integer.TryParse(If(TryCast(_cboScala.SelectedItem, String), "1:50").Replace("1:", ""), sc)
            ' A denominator of zero or below becomes 50. For example, "1:200" gives a ratio of
            ' 200.
            _ScalaRatio = If(sc > 0, sc, 50)
            _PrinterName = If(TryCast(_cboPrinter.SelectedItem, String), "")
            Dim fmt As String = If(TryCast(_cboPaperSize.SelectedItem, String), "A4")
            ' The lookup key always comes from the PaperSizesMm keys that filled the combo, or is
            ' "A4" when nothing is selected.
            Dim dims As SizeF = PaperSizesMm(fmt)
            _PaperWidthMm = dims.Width
            _PaperHeightMm = dims.Height
            _Landscape = _rbOrizzontale.Checked

            ' Salva impostazioni correnti come defaults
            AppSettings.PrintDefaultScale = $"1:{sc}"
            AppSettings.PrintDefaultFitToPage = _fitToPage
            AppSettings.PrintDefaultPrinter = _PrinterName
            AppSettings.PrintFilterLargeFormat = _chkFilterLarge.Checked
            AppSettings.SavePrintSettings()
        End Sub

    End Class

End Namespace
