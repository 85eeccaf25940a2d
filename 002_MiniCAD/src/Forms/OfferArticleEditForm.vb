' Edits one offer article in a modal dialog and then saves it or deletes it, using either the web
' API client or a direct SQL Server connection depending on an application setting. The
' constructor builds eight tabs of labelled text boxes and registers most of them in a dictionary
' keyed by field name. It then fills them from the row it was given, while numeric fields and the
' checkbox are held in separate members. Saving reads every control back into a new row, and the
' caller learns the outcome from the Saved, Deleted and Result properties. A dirty flag is set by
' edit events and cleared after load, save or delete, and it decides whether closing asks to
' discard changes.
Imports System.Globalization
Imports MiniCADLicensing
Imports MiniCADLicensing.OfferteRepository
Imports MiniCAD.Drawing
Imports MiniCAD.Localization

Namespace MiniCAD.Forms
    ''' <summary>
    ''' Dialog for one article row: the caller passes the row in, shows the form, and afterwards
    ''' reads Saved, Deleted and the Result values.
    ''' </summary>
    Friend Class OfferArticleEditForm
        Inherits Form

        ''' <summary>
        ''' Holds the initial values and the ArticoloIdx that save and delete act on; the form reads
        ''' it but never assigns to it.
        ''' </summary>
        Private ReadOnly _row As OfferArticleFullRow
        ''' <summary>
        ''' Maps a field key, either a column name such as "Modello" or a prefix joined to a
        ''' language, to its text box. PopulateControls and DoSave both walk this dictionary, so any
        ''' box registered here is loaded from and written back to Fields under the same key.
        ''' </summary>
        Private ReadOnly _textControls As New Dictionary(Of String, TextBox)
        Private _tabs As TabControl
        ''' <summary>
        ''' Set by TextChanged on editable boxes and by the checkbox; cleared after the initial load
        ''' and after a successful save or delete.
        ''' </summary>
        Private _dirty As Boolean = False
        ''' <summary>
        ''' Lets OnFormClosing skip the discard prompt when the close comes from Save and Close or
        ''' from Delete.
        ''' </summary>
        Private _closingAfterAction As Boolean = False

        ' Controlli gestiti manualmente (fuori da _textControls)
        Private _txtStatus As TextBox
        Private _txtLarghezza As TextBox
        Private _txtProfondita As TextBox
        Private _txtAltezza As TextBox
        Private _txtPeso As TextBox
        Private _txtVolume As TextBox
        Private _txtKCal As TextBox
        Private _txtKWatt As TextBox
        Private _txtSequenza As TextBox
        Private _txtSubTotale As TextBox
        Private _chkArticoloUfficiale As CheckBox

        ''' <summary>
        ''' Set once a save succeeds and never reset, so it stays True even if the user edits
        ''' further and then cancels.
        ''' </summary>
        Public Property Saved As Boolean = False
        Public Property Deleted As Boolean = False
        ''' <summary>
        ''' Trimmed Posizione, Modello and Italian short description as of the last successful save,
        ''' for the caller to refresh its own display.
        ''' </summary>
        Public Property ResultPosizione As String = ""
        Public Property ResultModello As String = ""
        Public Property ResultDescrizione As String = ""

        Private Shared ReadOnly PanelBack As Color = Color.FromArgb(40, 40, 55)
        Private Shared ReadOnly FieldBack As Color = Color.FromArgb(55, 55, 70)
        Private Shared ReadOnly FieldBackReadOnly As Color = Color.FromArgb(45, 45, 55)
        Private Shared ReadOnly FieldFore As Color = Color.White
        Private Shared ReadOnly LabelFore As Color = Color.LightGray

        ''' <summary>
        ''' Order matters: BuildUI must create and register every control before PopulateControls
        ''' reads them, and loading text fires TextChanged, which is why the flag is reset
        ''' afterwards.
        ''' </summary>
        Public Sub New(row As OfferArticleFullRow)
            MyBase.New()
            _row = row
            Me.Text = Loc.T("OfferArticleEditForm_Title")
            Me.FormBorderStyle = FormBorderStyle.Sizable
            Me.StartPosition = FormStartPosition.CenterParent
            Me.Size = New Size(980, 720)
            Me.MinimumSize = New Size(760, 480)
            Me.MaximizeBox = True
            Me.MinimizeBox = False
            Me.BackColor = PanelBack
            Me.ForeColor = FieldFore

            BuildUI()
            PopulateControls()

            ' Resetta dirty flag dopo caricamento iniziale (evita prompt in chiusura subito dopo apertura)
            _dirty = False
        End Sub

        ' ============================================================
        ' BUILD UI
        ' ============================================================
        Private Sub BuildUI()
            ' The tabs are owner-drawn so the dark colours also apply to the headers;
            ' OnDrawTabItem paints them.
            _tabs = New TabControl With {
                .Dock = DockStyle.Fill,
                .DrawMode = TabDrawMode.OwnerDrawFixed,
                .ItemSize = New Size(150, 26),
                .Padding = New Point(10, 4)
            }

            AddHandler _tabs.DrawItem, AddressOf OnDrawTabItem

            Dim tabDati = New TabPage(Loc.T("OfferArticleEditForm_Tab_DatiGenerali")) With {.BackColor = PanelBack}
            BuildDatiGeneraliTab(tabDati)

            Dim tabListini = New TabPage(Loc.T("OfferArticleEditForm_Tab_Listini")) With {.BackColor = PanelBack}
            ' (no controls yet, placeholder)

            Dim tabTech = New TabPage(Loc.T("OfferArticleEditForm_Tab_CaratteristicheTecniche")) With {.BackColor = PanelBack}
            BuildCaratteristicheTecnicheTab(tabTech)

            Dim tabAllegati = New TabPage(Loc.T("OfferArticleEditForm_Tab_Allegati")) With {.BackColor = PanelBack}
            BuildAllegatiTab(tabAllegati)

            Dim tabLavorazioni = New TabPage(Loc.T("OfferArticleEditForm_Tab_Lavorazioni")) With {.BackColor = PanelBack}
            ' (placeholder)

            Dim tabImballo = New TabPage(Loc.T("OfferArticleEditForm_Tab_Imballo")) With {.BackColor = PanelBack}
            ' (placeholder)

            Dim tabCad = New TabPage(Loc.T("OfferArticleEditForm_Tab_CAD")) With {.BackColor = PanelBack}
            BuildCadTab(tabCad)

            Dim tabAltri = New TabPage(Loc.T("OfferArticleEditForm_Tab_AltriDati")) With {.BackColor = PanelBack}
            BuildAltriDatiTab(tabAltri)

            ' The order in this array is the order of the tabs on screen.
            _tabs.TabPages.AddRange({tabDati, tabListini, tabTech, tabAllegati, tabLavorazioni, tabImballo, tabCad, tabAltri})
            ' The Fill control is added before the Top-docked button bar, so docking gives the bar
            ' its strip first and the tabs take the remaining area.
            Me.Controls.Add(_tabs)

            ' Barra dei bottoni
            Dim bottomPanel = New Panel With {.Dock = DockStyle.Top, .Height = 46, .BackColor = Color.FromArgb(45, 45, 45)}

            Dim btnSave = MakeToolButton(Loc.T("OfferArticleEditForm_Btn_Save"), Color.FromArgb(55, 90, 145))
            Dim btnSaveClose = MakeToolButton(Loc.T("OfferArticleEditForm_Btn_SaveClose"), Color.FromArgb(55, 90, 145))
            Dim btnCancel = MakeToolButton(Loc.T("Common_Cancel"), Color.FromArgb(55, 55, 70))
            Dim btnDelete = MakeToolButton(Loc.T("OfferArticleEditForm_Btn_Delete"), Color.FromArgb(140, 45, 45))

            ' Buttons are laid out left to right with an 8 pixel gap. If Save is 70 wide it sits
            ' at x=8, and the next button starts at 86.
            Dim x = 8
            For Each b In {btnSave, btnSaveClose, btnCancel, btnDelete}
                b.Location = New Point(x, 8)
                bottomPanel.Controls.Add(b)
                x += b.Width + 8
            Next

            ' Both save buttons call DoSave; the flag only decides whether the form closes after a
            ' successful write.
            AddHandler btnSave.Click, Sub(s, ev) DoSave(False)
            AddHandler btnSaveClose.Click, Sub(s, ev) DoSave(True)
            ' Close goes through OnFormClosing, so unsaved edits still prompt.
            AddHandler btnCancel.Click, Sub(s, ev) Me.Close()
            AddHandler btnDelete.Click, AddressOf OnDeleteClick

            ' With no default button, pressing Enter in a field never triggers a save.
            Me.AcceptButton = Nothing
            ' Esc presses Cancel, which takes the same close path and prompts the same way.
            Me.CancelButton = btnCancel

            Me.Controls.Add(bottomPanel)
        End Sub

        ''' <summary>
        ''' The width is the caption's measured pixel width in the default font plus 30 pixels of
        ''' padding, so localized captions of any length fit.
        ''' </summary>
        Private Shared Function MakeToolButton(caption As String, baseColor As Color) As Button
            Return New Button With {
                .Text = caption,
                .Height = 30,
                .Width = TextRenderer.MeasureText(caption, DefaultFontForButtons).Width + 30,
                .FlatStyle = FlatStyle.Flat,
                .BackColor = baseColor,
                .ForeColor = Color.White
            }
        End Function
        Private Shared ReadOnly Property DefaultFontForButtons As Font
            Get
                Return SystemFonts.DefaultFont
            End Get
        End Property

        ''' <summary>
        ''' Paints one tab header for both the main tabs and the language sub-tabs. The selected tab
        ''' gets a lighter background and white text, the others a dark background and light grey
        ''' text, with the text centred in the header bounds.
        ''' </summary>
        Private Sub OnDrawTabItem(sender As Object, e As DrawItemEventArgs)
            Dim tc = DirectCast(sender, TabControl)
            Dim tp = tc.TabPages(e.Index)
            Dim selected = (e.Index = tc.SelectedIndex)
            Dim back = If(selected, Color.FromArgb(60, 60, 85), Color.FromArgb(35, 35, 45))
            Using bg = New SolidBrush(back)
                e.Graphics.FillRectangle(bg, e.Bounds)
            End Using
            Dim fore = If(selected, Color.White, Color.LightGray)
            Dim sel = New StringFormat With {
                .Alignment = StringAlignment.Center,
                .LineAlignment = StringAlignment.Center
            }
            Using brush = New SolidBrush(fore)
                e.Graphics.DrawString(tp.Text, tc.Font, brush, e.Bounds, sel)
            End Using
        End Sub

        ' ============================================================
        ' BUILDER HELPERS
        ' ============================================================
        Private Function AddTextRow(parent As Control, labelText As String, y As Integer,
                                    Optional width As Integer = 420, Optional labelWidth As Integer = 190,
                                    Optional multilineHeight As Integer = 0, Optional readOnlyField As Boolean = False) As TextBox
            ' Places a label at x=14 and a text box at x=labelWidth on the same row, with the
            ' label moved 3 pixels down to line up with the box text. Returns the box so the
            ' caller can keep or register it.
            Dim lbl = New Label With {
                .Text = labelText,
                .Location = New Point(14, y + 3),
                .AutoSize = True,
                .ForeColor = LabelFore
            }
            Dim txt = New TextBox With {
                .Location = New Point(labelWidth, y),
                .Width = width,
                .BackColor = If(readOnlyField, FieldBackReadOnly, FieldBack),
                .ForeColor = If(readOnlyField, Color.Gray, FieldFore),
                .BorderStyle = BorderStyle.FixedSingle,
                .ReadOnly = readOnlyField
            }
            ' A positive height makes the box a scrolling multiline field that takes Enter as a
            ' new line.
            If multilineHeight > 0 Then
                txt.Multiline = True
                txt.Height = multilineHeight
                txt.ScrollBars = ScrollBars.Vertical
                txt.AcceptsReturn = True
            End If
            ' Read-only boxes get no handler, so only editable fields can mark the form dirty.
            If Not readOnlyField Then
                AddHandler txt.TextChanged, Sub(s, ev) _dirty = True
            End If

            parent.Controls.Add(lbl)
            parent.Controls.Add(txt)
            Return txt
        End Function

        ' ============================================================
        ' TAB "DATI GENERALI"
        ' ============================================================
        Private Sub BuildDatiGeneraliTab(page As TabPage)
            ' Prima sezione: header + colonna
            Dim header = New Panel With {.Dock = DockStyle.Top, .BackColor = PanelBack}
            ' Each single-line row moves y down by 30, while the Note box is 60 high and moves it
            ' by 72. With ten single rows before it, Note starts at 310 and the panel ends up 388
            ' high.
            Dim y = 10

            ' Status is read-only and kept outside _textControls, so it is shown but never written
            ' back.
            _txtStatus = AddTextRow(header, Loc.T("OfferArticleEditForm_Lbl_Status"), y, 80, 190, 0, True) : y += 30
            _textControls("Posizione") = AddTextRow(header, Loc.T("OfferArticleEditForm_Lbl_Posizione"), y, 420) : y += 30
            _textControls("Modello") = AddTextRow(header, Loc.T("OfferArticleEditForm_Lbl_Modello"), y, 420) : y += 30
            _textControls("Marca") = AddTextRow(header, Loc.T("OfferArticleEditForm_Lbl_Marca"), y, 420) : y += 30
            _textControls("Fornitore") = AddTextRow(header, Loc.T("OfferArticleEditForm_Lbl_Fornitore"), y, 420) : y += 30
            _textControls("Un_misura") = AddTextRow(header, Loc.T("OfferArticleEditForm_Lbl_UnMisura"), y, 80) : y += 30
            _textControls("Dimensioni") = AddTextRow(header, Loc.T("OfferArticleEditForm_Lbl_Dimensioni"), y, 420) : y += 30
            ' Width, depth and height are integers parsed on save, so they stay out of the string
            ' dictionary.
            _txtLarghezza = AddTextRow(header, Loc.T("OfferArticleEditForm_Lbl_Larghezza"), y, 100) : y += 30
            _txtProfondita = AddTextRow(header, Loc.T("OfferArticleEditForm_Lbl_Profondita"), y, 100) : y += 30
            _txtAltezza = AddTextRow(header, Loc.T("OfferArticleEditForm_Lbl_Altezza"), y, 100) : y += 30
            _textControls("Note") = AddTextRow(header, Loc.T("OfferArticleEditForm_Lbl_Note"), y, 420, 190, 60) : y += 72
            header.Height = y + 6

            ' Seconda sezione: sub-tab lingue
            Dim langTabs = New TabControl With {
                .Dock = DockStyle.Fill,
                .DrawMode = TabDrawMode.OwnerDrawFixed,
                .ItemSize = New Size(90, 24)
            }
            AddHandler langTabs.DrawItem, AddressOf OnDrawTabItem

            ' Adds one sub-tab per article language. Each field key is the column prefix followed
            ' by the language name, for example "db_" joined to a language.
            For Each lang In ArticleLanguages
                Dim lpage = New TabPage(lang) With {.BackColor = PanelBack, .AutoScroll = True}
                Dim yy = 10
                For Each f In DescriptionFieldSpecs
                    Dim key = f.ColumnPrefix & lang
                    ' I campi db_ stanno su una riga; dm_ e il resto sono multilinea
                    Dim mh = If(f.ColumnPrefix = "db_", 0, If(f.ColumnPrefix = "dm_", 60, 120))
                    ' The heights are 0, 60 or 120, and each row moves yy down by its height plus
                    ' 12, or by 30 for a single line. A dm_ field therefore takes 72 and any other
                    ' multiline field takes 132.
                    Dim ctl = AddTextRow(lpage, f.Label, yy, 520, 160, mh)
                    _textControls(key) = ctl
                    yy += If(mh > 0, mh + 12, 30)
                Next
                langTabs.TabPages.Add(lpage)
            Next

            ' Uses the same docking order as BuildUI: the fill control goes in first and the
            ' header panel second, so the header sits on top.
            page.Controls.Add(langTabs)
            page.Controls.Add(header)
        End Sub

        ' ============================================================
        ' TAB "CARATTERISTICHE TECNICHE"
        ' ============================================================
        Private Sub BuildCaratteristicheTecnicheTab(page As TabPage)
            Dim header = New Panel With {.Dock = DockStyle.Top, .BackColor = PanelBack}
            Dim y = 10
            ' Weight, volume, gas power and electric power are doubles parsed on save. The header
            ' height comes to 10 + 4×30 + 6 = 136.
            _txtPeso = AddTextRow(header, Loc.T("OfferArticleEditForm_Lbl_Peso"), y, 100, 190) : y += 30
            _txtVolume = AddTextRow(header, Loc.T("OfferArticleEditForm_Lbl_Volume"), y, 100, 190) : y += 30
            _txtKCal = AddTextRow(header, Loc.T("OfferArticleEditForm_Lbl_KWGas"), y, 100, 190) : y += 30
            _txtKWatt = AddTextRow(header, Loc.T("OfferArticleEditForm_Lbl_KWatt"), y, 100, 190) : y += 30
            header.Height = y + 6

            Dim langTabs = New TabControl With {
                .Dock = DockStyle.Fill,
                .DrawMode = TabDrawMode.OwnerDrawFixed,
                .ItemSize = New Size(90, 24)
            }
            AddHandler langTabs.DrawItem, AddressOf OnDrawTabItem

            ' Every sub-tab shows the same TechFieldSpecs, so each label carries its language in
            ' parentheses to tell the tabs apart.
            For Each lang In ArticleLanguages
                Dim lpage = New TabPage(lang) With {.BackColor = PanelBack, .AutoScroll = True}
                Dim yy = 10
                For Each f In TechFieldSpecs
                    Dim key = f.ColumnPrefix & lang
                    Dim ctl = AddTextRow(lpage, f.Label & " (" & lang & ")", yy, 420, 220, 0, False)
                    _textControls(key) = ctl
                    yy += 30
                Next
                langTabs.TabPages.Add(lpage)
            Next
            page.Controls.Add(langTabs)
            page.Controls.Add(header)
        End Sub

        ' ============================================================
        ' TAB "ALLEGATI"
        ' ============================================================
        Private Sub BuildAllegatiTab(page As TabPage)
            page.AutoScroll = True
            Dim y = 10
            ' Registers the keys Allegato_01 to Allegato_21. AllegatoLabels is read from index 0,
            ' so it must hold at least 21 entries or the indexer throws during construction.
            For i = 1 To 21
                Dim key = "Allegato_" & i.ToString("00")
                Dim label = AllegatoLabels(i - 1)
                Dim txt = AddTextRow(page, label, y, 560, 220, 0, False)
                _textControls(key) = txt
                y += 30
            Next
        End Sub

        ' ============================================================
        ' TAB "CAD"
        ' ============================================================
        Private Sub BuildCadTab(page As TabPage)
            Dim y = 10
            _textControls("AcadBlk2D") = AddTextRow(page, Loc.T("OfferArticleEditForm_Lbl_AcadBlk2D"), y, 480) : y += 30
            _textControls("AcadBlk3D") = AddTextRow(page, Loc.T("OfferArticleEditForm_Lbl_AcadBlk3D"), y, 480) : y += 30
        End Sub

        ' ============================================================
        ' TAB "ALTRI DATI"
        ' ============================================================
        Private Sub BuildAltriDatiTab(page As TabPage)
            page.AutoScroll = True
            Dim y = 10
            ' Sequenza is an integer parsed on save and kept outside the dictionary.
            _txtSequenza = AddTextRow(page, Loc.T("OfferArticleEditForm_Lbl_Sequenza"), y, 80) : y += 30

            _chkArticoloUfficiale = New CheckBox With {
                .Text = Loc.T("OfferArticleEditForm_Lbl_ArticoloUfficiale"),
                .Location = New Point(14, y),
                .AutoSize = True,
                .ForeColor = LabelFore
            }
            ' A checkbox has no TextChanged, so it marks the form dirty through its own event.
            AddHandler _chkArticoloUfficiale.CheckedChanged, Sub(s, ev) _dirty = True
            page.Controls.Add(_chkArticoloUfficiale)
            y += 30

            ' The plain Immagine field and the four numbered ones share the same label text; the
            ' numbered ones add their two-digit suffix.
            _textControls("Immagine") = AddTextRow(page, Loc.T("OfferArticleEditForm_Lbl_Immagine"), y, 420) : y += 30
            ' Immagine_01..04
            For i = 1 To 4
                Dim key = "Immagine_" & i.ToString("00")
                Dim lbl = Loc.T("OfferArticleEditForm_Lbl_Immagine") & " " & i.ToString("00")
                Dim txt = AddTextRow(page, lbl, y, 420) : y += 30
                _textControls(key) = txt
            Next
            ' Multiline rows are 60 high and move y down by 72.
            _textControls("Alternative") = AddTextRow(page, Loc.T("OfferArticleEditForm_Lbl_Alternative"), y, 420, 190, 60) : y += 72
            _textControls("Accessori") = AddTextRow(page, Loc.T("OfferArticleEditForm_Lbl_Accessori"), y, 420, 190, 60) : y += 72
            _textControls("WebSite") = AddTextRow(page, Loc.T("OfferArticleEditForm_Lbl_WebSite"), y, 420) : y += 30
            ' SubTotale is parsed as a double on save.
            _txtSubTotale = AddTextRow(page, Loc.T("OfferArticleEditForm_Lbl_SubTotale"), y, 120) : y += 30
        End Sub

        ' ============================================================
        ' POPOLAMENTO
        ' ============================================================
        Private Sub PopulateControls()
            ' Keys missing from the row's Fields show as empty text. Because DoSave writes every
            ' key back, such a key is then sent as an empty string.
            For Each kvp In _textControls
                kvp.Value.Text = If(_row.Fields.ContainsKey(kvp.Key), _row.Fields(kvp.Key), "")
            Next
            ' Numbers are formatted with the current culture, the same culture that ParseInt and
            ' ParseDouble use, so unedited values parse back as displayed.
            _txtStatus.Text = _row.Status.ToString(CultureInfo.CurrentCulture)
            _txtLarghezza.Text = _row.Larghezza.ToString(CultureInfo.CurrentCulture)
            _txtProfondita.Text = _row.Profondita.ToString(CultureInfo.CurrentCulture)
            _txtAltezza.Text = _row.Altezza.ToString(CultureInfo.CurrentCulture)
            ' Saving parses the text again, so the numbers are shown unrounded: a stored 1.256 is
            ' written back as 1.256 when the field was never touched.
            _txtPeso.Text = _row.Peso.ToString(CultureInfo.CurrentCulture)
            _txtVolume.Text = _row.Volume.ToString(CultureInfo.CurrentCulture)
            _txtKCal.Text = _row.KCal.ToString(CultureInfo.CurrentCulture)
            _txtKWatt.Text = _row.KWatt.ToString(CultureInfo.CurrentCulture)
            _txtSequenza.Text = _row.Sequenza.ToString(CultureInfo.CurrentCulture)
            _txtSubTotale.Text = _row.SubTotale.ToString(CultureInfo.CurrentCulture)
            _chkArticoloUfficiale.Checked = _row.ArticoloUfficiale
        End Sub

        ''' <summary>
        ''' Used for the integer fields; an exception here stops DoSave before anything is written.
        ''' </summary>
        Private Shared Function ParseInt(s As String) As Integer
            Dim v As Integer
            ' Empty text returns 0. Text that fails to parse, overflows Integer or has a non-zero
            ' fractional part stops the save, whose error message names it.
            If Integer.TryParse(s, System.Globalization.NumberStyles.Any, CultureInfo.CurrentCulture, v) Then Return v
            ' The blank check comes after the parse attempt, so blank text, which TryParse
            ' rejects, returns 0 instead of raising an error.
            If String.IsNullOrWhiteSpace(s) Then Return 0
            Throw New FormatException(Loc.T("ArticleDetailsDialog_Msg_InvalidNumber", s))
        End Function

        ''' <summary>
        ''' Double counterpart of ParseInt, used for weight, volume, the two power fields and the
        ''' subtotal.
        ''' </summary>
        Private Shared Function ParseDouble(s As String) As Double
            Dim v As Double
            ' NumberStyles.Any accepts group separators, so where the current culture groups with
            ' "." (as it-IT does), "1.5" parses as 15. Empty text becomes 0; unparseable text stops
            ' the save, whose error message names it.
            If Double.TryParse(s, System.Globalization.NumberStyles.Any, CultureInfo.CurrentCulture, v) Then Return v
            If String.IsNullOrWhiteSpace(s) Then Return 0
            Throw New FormatException(Loc.T("ArticleDetailsDialog_Msg_InvalidNumber", s))
        End Function

        ' ============================================================
        ' SALVATAGGIO
        ' ============================================================
        Private Sub DoSave(closeAfter As Boolean)
            ' All parsing happens inside this Try, so a bad number shows the error message, keeps
            ' the form open and leaves the dirty flag set.
            Try
                Cursor.Current = Cursors.WaitCursor

                ' Builds a new row instead of editing _row, so a failed save leaves the original
                ' untouched. Only ArticoloIdx is copied from _row, and Status is not set here.
                Dim rowToSave As New OfferArticleFullRow() With {
                    .ArticoloIdx = _row.ArticoloIdx,
                    .Larghezza = ParseInt(_txtLarghezza.Text),
                    .Profondita = ParseInt(_txtProfondita.Text),
                    .Altezza = ParseInt(_txtAltezza.Text),
                    .Peso = ParseDouble(_txtPeso.Text),
                    .Volume = ParseDouble(_txtVolume.Text),
                    .KCal = ParseDouble(_txtKCal.Text),
                    .KWatt = ParseDouble(_txtKWatt.Text),
                    .Sequenza = ParseInt(_txtSequenza.Text),
                    .ArticoloUfficiale = _chkArticoloUfficiale.Checked,
                    .SubTotale = ParseDouble(_txtSubTotale.Text)
                }
                ' Every registered text box is written back, whether empty or not.
                For Each kvp In _textControls
                    rowToSave.Fields(kvp.Key) = kvp.Value.Text
                Next

                ' When the API setting is on, the row goes to the API client with credentials from
                ' the current license; otherwise it is written over a direct SQL connection.
                If Drawing.AppSettings.AsOfferteUsesApi Then
                    Dim payload = Licensing.LicenseGate.CurrentLicense
                    AcadSelectorApiClient.SaveArticleFullRow(Drawing.AppSettings.AsOfferteApiBaseUrl, payload.ApiKey, payload.TableName, payload.CodiceCliente, rowToSave)
                Else
                    Using conn As New System.Data.SqlClient.SqlConnection(Drawing.AppSettings.AsOfferteConnectionString)
                        conn.Open()
                        ' On any failure the transaction is rolled back and the exception rethrown
                        ' to the outer Catch. Saved then stays False and the dialog stays open.
                        Using tx = conn.BeginTransaction()
                            Try
                                UpdateArticleFullRow(conn, tx, rowToSave)
                                tx.Commit()
                            Catch
                                tx.Rollback()
                                Throw
                            End Try
                        End Using
                    End Using
                End If

                ' Reached only after the write returned without error.
                Me.Saved = True
                Me.ResultPosizione = _textControls("Posizione").Text.Trim()
                Me.ResultModello = _textControls("Modello").Text.Trim()
                ' Reads the key built from the "db_" prefix and the language "Italiano", so
                ' BuildDatiGeneraliTab must have registered that combination.
                Me.ResultDescrizione = _textControls("db_Italiano").Text.Trim()
                _dirty = False
                If closeAfter Then
                    ' Set before Close so that OnFormClosing skips the discard prompt.
                    _closingAfterAction = True
                    Me.DialogResult = DialogResult.OK
                    Me.Close()
                Else
                    ' Saving without closing keeps the form open, and any later edit sets _dirty
                    ' again.
                    MessageBox.Show(Loc.T("OfferArticleEditForm_Msg_Saved"), Loc.T("OfferArticleEditForm_Title"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Catch ex As Exception
                MessageBox.Show(Loc.T("OfferArticleEditForm_Msg_SaveError", ex.Message), Loc.T("OfferArticleEditForm_Title"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                ' The cursor is restored on every path, success or failure.
                Cursor.Current = Cursors.Default
            End Try
        End Sub

        ''' <summary>
        ''' Asks for confirmation first, and any answer but Yes leaves the article untouched. It
        ''' then makes the same API-or-SQL choice as DoSave, identifying the article only by
        ''' ArticoloIdx.
        ''' </summary>
        Private Sub OnDeleteClick(sender As Object, e As EventArgs)
            Dim answer = MessageBox.Show(Loc.T("OfferArticleEditForm_Msg_ConfirmDelete"), Loc.T("OfferArticleEditForm_Title"), MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            If answer <> DialogResult.Yes Then Return
            Try
                Cursor.Current = Cursors.WaitCursor
                If Drawing.AppSettings.AsOfferteUsesApi Then
                    Dim payload = Licensing.LicenseGate.CurrentLicense
                    AcadSelectorApiClient.RemoveArticolo(Drawing.AppSettings.AsOfferteApiBaseUrl, payload.ApiKey, payload.TableName, payload.CodiceCliente, _row.ArticoloIdx)
                Else
                    Using conn As New System.Data.SqlClient.SqlConnection(Drawing.AppSettings.AsOfferteConnectionString)
                        conn.Open()
                        ' Rolled back and rethrown on failure, so Deleted stays False and the
                        ' dialog stays open with the error shown.
                        Using tx = conn.BeginTransaction()
                            Try
                                DeleteArticolo(conn, tx, _row.ArticoloIdx)
                                tx.Commit()
                            Catch
                                tx.Rollback()
                                Throw
                            End Try
                        End Using
                    End Using
                End If
                ' Deleted together with DialogResult OK tells the caller the article is gone. The
                ' dirty state is cleared because the edits no longer matter.
                Me.Deleted = True
                _dirty = False
                _closingAfterAction = True
                Me.DialogResult = DialogResult.OK
                Me.Close()
            Catch ex As Exception
                ' Delete failures reuse the save-error text, with the exception message filled in.
                MessageBox.Show(Loc.T("OfferArticleEditForm_Msg_SaveError", ex.Message), Loc.T("OfferArticleEditForm_Title"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                Cursor.Current = Cursors.Default
            End Try
        End Sub

        ' ============================================================
        ' PROTEZIONE CHIUSURA DIRTY
        ' ============================================================
        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            ' Runs for every close, whether from Cancel, Esc or the window's close box. Any answer
            ' but Yes cancels the close and keeps the edits.
            If _dirty AndAlso Not _closingAfterAction Then
                Dim ans = MessageBox.Show(Loc.T("OfferArticleEditForm_Msg_DiscardChanges"), Loc.T("OfferArticleEditForm_Title"), MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
                If ans <> DialogResult.Yes Then
                    e.Cancel = True
                    Return
                End If
            End If
            ' Returning early skips this base call, so FormClosing subscribers are not raised for
            ' a cancelled close.
            MyBase.OnFormClosing(e)
        End Sub

    End Class
End Namespace
