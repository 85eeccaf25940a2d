' Shows the article record linked to a drawing block in a fixed-size dark dialog and lets the user
' edit and save it. The constructor removes a trailing numeric suffix from the block name.
' LoadArticleData then picks a source from the settings: the main catalog database, an offer row
' matched by the block's position attribute, or a master-table baseline overlaid with buffered
' edits keyed by document file name and block unique code. BuildDetailsUI renders each field as a
' read-only text box registered in _valueBoxes. OnEditOrSaveClick toggles those boxes to editable,
' validates them and hands the collected values to SaveArticleData, which writes to the same kind
' of source the load chose. Fields set during loading (_bufferedMode, _articoloIdx, _uniqueCode,
' _forceModelloChange) therefore decide which save path runs.
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports MiniCAD.Commands


Namespace MiniCAD.Drawing
''' <summary>
''' A child dialog that displays – and optionally edits – the full
''' article record linked to a specific block instance.
''' For catalog-sourced rows in an Offerte document, edit mode uses an
''' in-memory buffer (PendingArticleEdits) to avoid modifying the master DB.
''' </summary>
Friend Class ArticleDetailsDialog
    Inherits Form

    ' ── Colours ────────────────────────────────────────────────────────

    Private Shared ReadOnly BgDark As Color = Color.FromArgb(40, 40, 55)
    Private Shared ReadOnly FgMain As Color = Color.White
    Private Shared ReadOnly FgSub As Color = Color.LightGray
    ''' <summary>
    ''' Background of editable controls; read-only value boxes use BgDark instead so they blend into
    ''' the form until edit mode switches them to this colour.
    ''' </summary>
    Private Shared ReadOnly BgCtrl As Color = Color.FromArgb(55, 55, 72)

    ' ── Controls ───────────────────────────────────────────────────────
    Private _picImage As PictureBox
    ''' <summary>
    ''' Lists the attachment keys gathered in _allegati; the selected key's value is shown in
    ''' _txtAllegatoValue.
    ''' </summary>
    Private _cboAllegati As ComboBox
    Private _txtAllegatoValue As TextBox
    ''' <summary>
    ''' Attachment key to value, filled only while loading: from offer-detail keys starting with
    ''' Allegato_, or from the non-blank Allegato_01..21 master columns. It stays empty in
    ''' main-catalog mode, which disables the combo.
    ''' </summary>
    Private ReadOnly _allegati As New Dictionary(Of String, String)
    ''' <summary>
    ''' One text box per displayed field key, filled by AddDetailRow. The edit toggle, the
    ''' validation and the save all iterate this map, so its keys are exactly the keys passed to
    ''' SaveArticleData.
    ''' </summary>
    Private ReadOnly _valueBoxes As New Dictionary(Of String, TextBox)
    ''' <summary>
    ''' Block name without its numeric suffix; the lookup key for loading and the WHERE key for
    ''' main-catalog saves.
    ''' </summary>
    Private _codice As String = ""
    ''' <summary>
    ''' Tracks which half of the Edit/Save toggle the next button click performs.
    ''' </summary>
    Private _editing As Boolean = False
    Private _btnEdit As Button

    ' ── Document / position context (for edit source decisions) ───────
    Private _document As DrawingDocument
    Private _block As MiniCAD.Entities.BlockReference
    ''' <summary>
    ''' Article index of the offer row matched at load. It stays 0 when no row matched, and
    ''' SaveArticleData then refuses a direct offer update.
    ''' </summary>
    Private _articoloIdx As Integer = 0
    ''' <summary>
    ''' Trimmed fourth block attribute, compared with each label in an offer row's comma-separated
    ''' Posizione list.
    ''' </summary>
    Private _posLabel As String = ""
    Private _uniqueCode As String = ""
    ''' <summary>
    ''' Set when no offer row matched but a master baseline was found; saves then go to
    ''' PendingArticleEdits instead of the database, and the title gets a draft suffix.
    ''' </summary>
    Private _bufferedMode As Boolean = False
    ''' <summary>
    ''' True for catalog-sourced (non-custom) blocks: editing Modello is
    ''' permitted and required (the code gets <c>CST_</c>-prefixed on save).
    ''' </summary>
    Private _forceModelloChange As Boolean = False
    ''' <summary>Modello captured at dialog load; used to validate that the
    ''' user actually changed it during editing.</summary>
    Private _originalModello As String = ""

    ' Listino master numeric fields that must be stored as valid numbers.
    Private Shared ReadOnly NumericKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "L01_PrezzoUnit", "Peso", "Volume", "Kcal", "KWatt", "Larghezza", "Profondità", "Altezza"
    }

    ' ──────────────────────────────────────────────────────────────────
    Public Sub New(document As DrawingDocument, block As MiniCAD.Entities.BlockReference)
        ' Kept for the loaders and the save, which read the document's FileName and the block's
        ' attributes and unique code.
        _document = document
        _block = block

        ' Turns an instance name such as "ABC_12_3" into "ABC_12"; this key is used both for the
        ' title and for every database lookup.
        Dim rawName = StripUniqueSuffix(block.BlockName)
        _codice = rawName

        ' Set before loading so both the error layout and the details layout share the title.
        Text = Localization.Loc.T("ArticleDetailsDialog_Title", rawName)

        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        BackColor = BgDark
        ForeColor = FgMain

        ' ── Load data and render ───────────────────────────────────────
        Dim notFoundMsg As String = ""
        Dim data As Dictionary(Of String, String) = Nothing
        ' Any exception while loading (connection, query) switches to the message-only layout and
        ' stops. No Edit button is created there, so no save path can run.
        Try
            data = LoadArticleData(rawName, notFoundMsg)
        Catch ex As Exception
            BuildNotFoundUI(rawName, Localization.Loc.T("ArticleDetailsDialog_Msg_DbReadError", ex.Message))
            Return
        End Try

        ' Nothing means either no record or an unmet precondition. A reason set by a loader wins
        ' over the generic not-found text.
        If data Is Nothing Then
            BuildNotFoundUI(rawName, If(String.IsNullOrEmpty(notFoundMsg),
                Localization.Loc.T("ArticleDetailsDialog_Msg_ArticleNotFound", rawName),
                notFoundMsg))
            Return
        End If

        ' _bufferedMode is only set inside LoadArticleData, so this check must follow the load.
        If _bufferedMode Then
            Text &= " " & Localization.Loc.T("ArticleDetailsDialog_DraftSuffix")
        End If

        ' Taken from the loaded data, which in buffered mode already includes pending overlays, so
        ' the must-change check compares against what the user saw on opening.
        _originalModello = GetVal(data, "Modello")
        BuildDetailsUI(data)
    End Sub

    ' ── GESTIONE CODICE UNIVOCO ────────────────────────────────────────

    Private Shared Function StripUniqueSuffix(blockName As String) As String
        ' Greedy match, so only the last "_digits" part is removed. A name without one is returned
        ' unchanged, and a code that itself ends in _digits is shortened too, e.g. "ABC_12" gives
        ' "ABC".
        Dim m = Regex.Match(blockName, "^(.*)_\d+$")
        Return If(m.Success, m.Groups(1).Value, blockName)
    End Function

    ' ── CARICAMENTO DATABASE ─────────────────────────────────────────

    ''' <summary>
    ''' Picks the correct source (offer DB, buffer overlay, master catalog)
    ''' and returns a data dictionary.
    ''' </summary>
    Private Function LoadArticleData(codice As String,
                                     ByRef notFoundMsg As String) _
        As Dictionary(Of String, String)

        ' Three cases: outside offer mode read the main catalog; offer mode through the API is
        ' unsupported and reports why; otherwise fall through to database offer mode.
        If Not AppSettings.UseAsOfferte Then
            Return LoadFromCatalogoPrincipale(codice)
        ElseIf AppSettings.AsOfferteUsesApi Then
            notFoundMsg = Localization.Loc.T("ArticleDetailsDialog_Msg_ApiOfferRowNotSupported")
            Return Nothing
        End If

        ' ── Database (AsOfferte) mode: capture location context ────────
        If _block.Attributes IsNot Nothing AndAlso _block.Attributes.Length > 3 Then
            _posLabel = If(_block.Attributes(3), "").Trim()
        End If
        ' May still be empty for blocks that never received a code; OnEditOrSaveClick assigns one
        ' on entering edit mode when buffered.
        _uniqueCode = BlockUniqueCode.GetCode(_block)
        ' Catalog-sourced blocks always carry a UniqueCode; custom ones don't.
        ' The presence of a persistent UniqueCode in a saved document is the
        ' authoritative signal that the article came from the catalog.
        _forceModelloChange = BlockUniqueCode.IsCatalogSourced(_block)

        ' An offer-row failure sets notFoundMsg but is not final. If the baseline is found, that
        ' message is ignored; if not, the constructor shows it.
        Dim fromOffer As Dictionary(Of String, String) = LoadFromOfferArticle(notFoundMsg)
        If fromOffer IsNot Nothing Then
            ' Article already linked to a specific offer row.
            Return fromOffer
        End If

        ' Not yet in the document: pre-fill from master catalog for editing.
        Dim baseline As Dictionary(Of String, String) = LoadCatalogBaselineForDraft(codice)
        ' No master row either: the offer lookup's reason, if any, reaches the user.
        If baseline Is Nothing Then Return Nothing

        ' From here on edits are buffered in memory rather than written to the offer database.
        _bufferedMode = True

        ' Overlay pending edits (block already in doc but not yet in DB).
        Dim pending As Dictionary(Of String, String) = Nothing
        ' Pending values replace baseline fields key by key, and keys absent from the buffer keep
        ' their master values. The buffer is keyed by file name plus unique code, so a block
        ' without a code gets no overlay.
        If Not String.IsNullOrEmpty(_uniqueCode) AndAlso
           PendingArticleEdits.TryGet(_document.FileName, _uniqueCode, pending) Then
            For Each kv In pending
                baseline(kv.Key) = kv.Value
            Next
        End If

        Return baseline
    End Function

    ''' <summary>
    ''' Loads the article detail from the offer DB for this specific slot.
    ''' </summary>
    Private Function LoadFromOfferArticle(ByRef notFoundMsg As String) _
        As Dictionary(Of String, String)

        ' Without a position label no offer row can be matched.
        If String.IsNullOrEmpty(_posLabel) Then
            notFoundMsg = Localization.Loc.T("ArticleDetailsDialog_Msg_NoPosition")
            Return Nothing
        End If

        Dim offerID As Integer = 0
        Dim offerCode As String = ""
        ' The drawing's file name identifies the linked offer; without that link there is nothing
        ' to search.
        If Not OffertaLink.TryLoad(_document.FileName, offerID, offerCode) Then
            notFoundMsg = Localization.Loc.T("ArticleDetailsDialog_Msg_NoOfferLinked")
            Return Nothing
        End If

        ' One connection serves both repository calls and is closed by Using, including on the
        ' early returns.
        Using sql As New SqlConnection(AppSettings.AsOfferteConnectionString)
            sql.Open()

            Dim rows As List(Of MiniCADLicensing.OfferteRepository.OfferArticleRow) =
                MiniCADLicensing.OfferteRepository.GetArticlesForOffer(sql, offerID)

            Dim matched As MiniCADLicensing.OfferteRepository.OfferArticleRow = Nothing
            ' Posizione may hold several labels, e.g. "A1, A2". Each is trimmed and compared
            ' case-insensitively, and the first article containing the label wins. The inner Exit
            ' For only leaves the split loop, hence the second check after it.
            For Each art In rows
                For Each p In art.Posizione.Split(","c)
                    If String.Equals(p.Trim(), _posLabel, StringComparison.OrdinalIgnoreCase) Then
                        matched = art
                        Exit For
                    End If
                Next
                If matched IsNot Nothing Then Exit For
            Next

            If matched Is Nothing Then
                notFoundMsg = Localization.Loc.T("ArticleDetailsDialog_Msg_NotInOffer", offerCode)
                Return Nothing
            End If

            ' Remembered so SaveArticleData can update this same row.
            _articoloIdx = matched.ArticoloIdx

            Dim data As Dictionary(Of String, String) =
                MiniCADLicensing.OfferteRepository.GetOfferArticleDetail(sql, _articoloIdx)
            If data Is Nothing Then
                notFoundMsg = Localization.Loc.T("ArticleDetailsDialog_Msg_ArticleNotFound", _codice)
                Return Nothing
            End If

            ' Attachment entries are copied aside for the combo. They also stay in data but never
            ' become rows, because BuildDetailsUI renders fixed key lists.
            For Each kv In data
                If kv.Key.StartsWith("Allegato_", StringComparison.OrdinalIgnoreCase) Then
                    _allegati(kv.Key) = kv.Value
                End If
            Next

            Return data
        End Using
    End Function

    ''' <summary>
    ''' Loads a pre-fill baseline for a brand-new article in an Offerte document.
    ''' Uses the Offerte MASTER database (Articoli) — not the full catalog DB. The
    ''' same Allegato_01..21 mapping is replicated from
    ''' MiniCADLicensing.OfferteRepository.GetOfferArticleDetail so that both tables behave identically.
    ''' </summary>
    Private Function LoadCatalogBaselineForDraft(codice As String) _
        As Dictionary(Of String, String)

        ' The baseline comes from the offer connection's Articoli table, not from
        ' DatabaseConnectionString.
        Using sql As New SqlConnection(AppSettings.AsOfferteConnectionString)
            sql.Open()

            ' Produces "Allegato_01, Allegato_02, …, Allegato_21"; the 00 format pads single
            ' digits so the names match the columns.
            Dim allegatiSelect As String = String.Join(", ",
                Enumerable.Range(1, 21).Select(Function(i) $"Allegato_{i:00}"))

            ' Accented column names are bracketed. Rows are matched on Modello, and only the first
            ' returned row is read.
            Dim q As String = "SELECT Modello, db_Italiano, Marca, Fornitore, " &
                "AcadBlk2D, AcadBlk3D, Immagine, " &
                "L01_Codice, [L01_Validità], L01_PrezzoUnit, " &
                "Dimensioni, Peso, Volume, KCal, KWatt, Alimentazione_Italiano, " &
                "Larghezza, [Profondità], Altezza, " &
                allegatiSelect &
                " FROM Articoli WHERE Modello = @codice"

            Using cmd As New SqlCommand(q, sql)
                cmd.Parameters.AddWithValue("@codice", codice)
                Using r As SqlDataReader = cmd.ExecuteReader()
                    ' No master row with this Modello: LoadArticleData returns Nothing and draft
                    ' mode is not entered.
                    If Not r.Read() Then Return Nothing

                    ' Keys line up with BuildDetailsUI's lists; the KCal column is stored under
                    ' "Kcal" to match the right-hand list and NumericKeys.
                    Dim data As New Dictionary(Of String, String) From {
                        {"Modello", Cs(r, "Modello")},
                        {"db_Italiano", Cs(r, "db_Italiano")},
                        {"Marca", Cs(r, "Marca")},
                        {"Fornitore", Cs(r, "Fornitore")},
                        {"AcadBlk2D", Cs(r, "AcadBlk2D")},
                        {"AcadBlk3D", Cs(r, "AcadBlk3D")},
                        {"Immagine", Cs(r, "Immagine")},
                        {"L01_Codice", Cs(r, "L01_Codice")},
                        {"L01_Validità", Cs(r, "L01_Validità")},
                        {"L01_PrezzoUnit", Cs(r, "L01_PrezzoUnit")},
                        {"Dimensioni", Cs(r, "Dimensioni")},
                        {"Peso", Cs(r, "Peso")},
                        {"Volume", Cs(r, "Volume")},
                        {"Kcal", Cs(r, "KCal")},
                        {"KWatt", Cs(r, "KWatt")},
                        {"Alimentazione_Italiano", Cs(r, "Alimentazione_Italiano")},
                        {"Larghezza", Cs(r, "Larghezza")},
                        {"Profondità", Cs(r, "Profondità")},
                        {"Altezza", Cs(r, "Altezza")}
                    }

                    ' Blank slots are skipped, so the combo lists only populated attachments;
                    ' unlike the offer path, these values are not put into data.
                    For i As Integer = 1 To 21
                        Dim key As String = $"Allegato_{i:00}"
                        Dim val As String = Cs(r, key)
                        If Not String.IsNullOrWhiteSpace(val) Then _allegati(key) = val
                    Next

                    Return data
                End Using
            End Using
        End Using
    End Function

    ''' <summary>Loads from the full Catalogo principale (AsOfferte = False).</summary>
    Private Function LoadFromCatalogoPrincipale(codice As String) _
        As Dictionary(Of String, String)

        ' Main catalog, selected when offer mode is off.
        Using sql As New SqlConnection(AppSettings.DatabaseConnectionString)
            sql.Open()

            ' The left join on language 1 keeps articles without a description; COALESCE turns the
            ' missing text into an empty string.
            Dim q As String = "SELECT a.[2D], a.[3D], a.Codice, a.IMG01, a.DimL, a.DimH, a.DimP, " &
                "a.ConsumoWatt, COALESCE(ad.DescCorta, '') AS DescCorta " &
                "FROM Articoli a LEFT JOIN ArticoliDescrizioni ad " &
                "ON ad.ArticoloID = a.ArticoloID AND ad.LinguaID = 1 " &
                "WHERE a.Codice = @codice"

            Using cmd As New SqlCommand(q, sql)
                cmd.Parameters.AddWithValue("@codice", codice)
                Using r As SqlDataReader = cmd.ExecuteReader()
                    If Not r.Read() Then Return Nothing

                    ' Only nine keys are filled here. The rest of the rendered rows show empty
                    ' because GetVal returns "" for absent keys.
                    Return New Dictionary(Of String, String) From {
                        {"Modello", Cs(r, "Codice")},
                        {"db_Italiano", Cs(r, "DescCorta")},
                        {"AcadBlk2D", Cs(r, "2D")},
                        {"AcadBlk3D", Cs(r, "3D")},
                        {"Immagine", Cs(r, "IMG01")},
                        {"Larghezza", Cs(r, "DimL")},
                        {"Profondità", Cs(r, "DimP")},
                        {"Altezza", Cs(r, "DimH")},
                        {"KWatt", Cs(r, "ConsumoWatt")}
                    }
                End Using
            End Using
        End Using
    End Function

    ' ── CONVERSIONE DEI DATI ──────────────────────────────────────────

    Private Shared Function Cs(r As SqlDataReader, col As String) As String
        ' GetOrdinal throws when the column is absent, which the constructor turns into the
        ' read-error layout.
        Dim i = r.GetOrdinal(col)
        If r.IsDBNull(i) Then Return ""
        Dim raw = r.GetValue(i)
        ' Decimals and floats become up to two decimals in invariant form: 3.0 gives "3", 12.5
        ' gives "12.5", 1.256 gives "1.26". Integers fall through to ToString.
        If TypeOf raw Is Double OrElse TypeOf raw Is Single OrElse TypeOf raw Is Decimal Then
            Return Convert.ToDouble(raw).ToString("0.##", CultureInfo.InvariantCulture)
        ElseIf TypeOf raw Is Date Then
            ' Dates are shown in day/month/year order.
            Return CDate(raw).ToString("dd/MM/yyyy")
        End If
        Return raw.ToString().Trim()
    End Function

    Private Shared Function GetVal(data As Dictionary(Of String, String),
                                   key As String) As String
        Dim v As String = Nothing
        ' A missing key yields "", so absent fields display empty and are saved as empty strings.
        Return If(data.TryGetValue(key, v), v, "")
    End Function

    ' ── INTERFACCIA UTENTE DELLA FINESTRA CON DETTAGLI ────────────────

    Private Sub BuildDetailsUI(data As Dictionary(Of String, String))
        ' The left column starts at 164, right of the 140 px image at x 14. Each row is a 130 px
        ' label plus a 190 px value, so the right column starts at 164+130+190+24 = 508.
        Dim labelW As Integer = 164
        Dim left2X2 As Integer = labelW + 130 + 190 + 24

        Dim margin As Integer = 14
        Dim topY As Integer = margin

        _picImage = New PictureBox With {
            .Location = New Point(14, topY),
            .Size = New Size(140, 140),
            .BackColor = Color.FromArgb(28, 28, 40),
            .BorderStyle = BorderStyle.FixedSingle,
            .SizeMode = PictureBoxSizeMode.Zoom
        }
        Controls.Add(_picImage)
        ' TryLoadImage leaves the box empty when the name is blank, the base path is unset or the
        ' file is absent.
        TryLoadImage(GetVal(data, "Immagine"))

        ' These fixed lists decide which fields appear and therefore which keys can be edited and
        ' saved; other keys in data are never saved.
        Dim leftKeys As String() = {
            "Modello", "db_Italiano", "Marca", "Fornitore",
            "AcadBlk2D", "AcadBlk3D", "Immagine",
            "L01_Codice", "L01_Validità", "L01_PrezzoUnit"
        }
        Dim rightKeys As String() = {
            "Dimensioni", "Peso", "Volume", "Kcal", "KWatt",
            "Alimentazione_Italiano", "Larghezza", "Profondità", "Altezza"
        }

        ' Rows are 24 px apart. With 10 left rows and 9 right rows, y ends at 14+240 = 254 and yR
        ' at 14+216 = 230.
        Dim y As Integer = margin
        For Each key In leftKeys
            AddDetailRow(labelW, y, 130, 190, key, GetVal(data, key))
            y += 24
        Next

        Dim yR As Integer = margin
        For Each key In rightKeys
            AddDetailRow(left2X2, yR, 130, 190, key, GetVal(data, key))
            yR += 24
        Next

        ' The attachment row sits under the left column at y.
        AddLabel(Localization.Loc.T("ArticleDetailsDialog_Label_Attachments"), labelW, y + 2, 130)

        ' The combo (100) plus a 4 px gap plus the value box (86) fills the same 190 px as a value
        ' field.
        _cboAllegati = New ComboBox() With {
            .Location = New Point(labelW + 130, y),
            .Width = 100,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .BackColor = BgCtrl,
            .ForeColor = FgMain
        }
        ' Keys are added in the order _allegati enumerates them.
        For Each k In _allegati.Keys
            _cboAllegati.Items.Add(k)
        Next
        Controls.Add(_cboAllegati)

        _txtAllegatoValue = New TextBox() With {
            .Location = New Point(labelW + 130 + 104, y),
            .Width = 86,
            .ReadOnly = True,
            .BackColor = BgCtrl,
            .ForeColor = FgMain,
            .BorderStyle = BorderStyle.FixedSingle
        }
        Controls.Add(_txtAllegatoValue)

        ' Tooltip to guide the user on how to open the attachment file.
        Dim tip As New ToolTip() With {.InitialDelay = 400}
        tip.SetToolTip(_txtAllegatoValue, Localization.Loc.T("ArticleDetailsDialog_Tooltip_DoubleClickToOpen"))

        ' Values starting with "http" are handed to the shell. Anything else is tried under each
        ' configured base folder in turn, and the first existing file opens. Path.Combine returns
        ' a rooted value unchanged, so absolute paths are checked as they are.
        AddHandler _txtAllegatoValue.DoubleClick,
            Sub(s, ev)
                Dim val = _txtAllegatoValue.Text.Trim()
                If String.IsNullOrEmpty(val) Then Return
                Try
                    If val.StartsWith("http", StringComparison.OrdinalIgnoreCase) Then
                        Process.Start(New ProcessStartInfo(val) With {.UseShellExecute = True})
                        Return
                    End If
                    For Each bp In {AppSettings.BlocksBasePath, AppSettings.Blocks3DBasePath,
                                    AppSettings.ImagesBasePath, AppSettings.CartigliBasePath,
                                    AppSettings.SchedeTecnicheBasePath}
                        ' Unconfigured folders are skipped rather than combined with an empty
                        ' base.
                        If String.IsNullOrWhiteSpace(bp) Then Continue For
                        Dim p = System.IO.Path.Combine(bp, val)
                        If System.IO.File.Exists(p) Then
                            Process.Start(New ProcessStartInfo(p) With {.UseShellExecute = True})
                            Return
                        End If
                    Next
                    ' Reached only when no base folder contains the file.
                    MessageBox.Show(Localization.Loc.T("ArticleDetailsDialog_Msg_FileNotFound") & Environment.NewLine & val,
                                    Localization.Loc.T("ArticleDetailsDialog_Title_OpenAttachment"),
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Exclamation)
                Catch ex As Exception
                    MessageBox.Show(Localization.Loc.T("ArticleDetailsDialog_Msg_CannotOpen") & Environment.NewLine &
                                    val & Environment.NewLine & ex.Message,
                                    Localization.Loc.T("ArticleDetailsDialog_Title_OpenAttachment"),
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Exclamation)
                End Try
            End Sub

        ' Attached before SelectedIndex is set below, so the initial selection already fills the
        ' value box.
        AddHandler _cboAllegati.SelectedIndexChanged,
            Sub(s, ev)
                Dim selectedKey = TryCast(_cboAllegati.SelectedItem, String)
                Dim v As String = ""
                If selectedKey IsNot Nothing Then _allegati.TryGetValue(selectedKey, v)
                _txtAllegatoValue.Text = v
            End Sub

        ' With no attachments the combo is disabled and the value box shows a placeholder.
        ' Double-clicking that placeholder then searches for it as a file name.
        If _cboAllegati.Items.Count > 0 Then
            _cboAllegati.SelectedIndex = 0
        Else
            _cboAllegati.Enabled = False
            _txtAllegatoValue.Text = Localization.Loc.T("ArticleDetailsDialog_Msg_NoAttachment")
        End If

        ' Moves past the attachment row: 254+24 = 278, so btnTop = max(278, 230)+10 = 288.
        y += 24

        Dim btnTop As Integer = Math.Max(y, yR) + 10

        ' Right-aligned with the right column's end: 508+130+190−80 = 748. The Edit button sits 96
        ' px to its left.
        Dim btnClose As New Button With {
            .Text = Localization.Loc.T("Common_Close"),
            .Location = New Point(left2X2 + 130 + 190 - 80, btnTop),
            .Width = 80, .Height = 26,
            .DialogResult = DialogResult.OK,
            .BackColor = Color.FromArgb(55, 65, 80),
            .ForeColor = FgMain,
            .FlatStyle = FlatStyle.Flat
        }
        ' Enter activates Close, which returns DialogResult.OK.
        AcceptButton = btnClose
        Controls.Add(btnClose)

        _btnEdit = New Button With {
            .Text = Localization.Loc.T("ArticleDetailsDialog_Btn_Edit"),
            .Location = New Point(btnClose.Left - 96, btnTop),
            .Width = 86,
            .Height = 26,
            .BackColor = Color.FromArgb(55, 90, 145),
            .ForeColor = FgMain,
            .FlatStyle = FlatStyle.Flat
        }
        AddHandler _btnEdit.Click, AddressOf OnEditOrSaveClick
        Controls.Add(_btnEdit)

        ' Width 508+320+14 = 842; height is btnTop+40, e.g. 328.
        ClientSize = New Size(left2X2 + 130 + 190 + 14, btnTop + 40)
    End Sub

    ''' <summary>
    ''' The same button toggles modes: the first click makes the boxes editable, the second
    ''' validates and saves. Only a successful save returns the dialog to read-only.
    ''' </summary>
    Private Sub OnEditOrSaveClick(sender As Object, e As EventArgs)
        If Not _editing Then
            ' For buffered mode, immediately assign the unique code so that the
            ' block is tracked from the moment the user starts editing.  This
            ' ensures PendingArticleEdits entries survive even if the user saves
            ' or checks them before committing the offer slot to the database.
            If _bufferedMode AndAlso String.IsNullOrEmpty(_uniqueCode) Then
                ' A non-empty code marks the document modified. Without a code, the later buffered
                ' save returns False.
                _uniqueCode = BlockUniqueCode.EnsureCode(_block, False)
                If Not String.IsNullOrEmpty(_uniqueCode) Then
                    _document.IsModified = True
                End If
            End If

            ' Catalog-sourced articles (_forceModelloChange = True) may change
            ' even the Modello field; the new value gets CST_ prepended on save.
            ' Custom articles (UseAsOfferte=True but not in catalog) keep Modello
            ' read-only throughout - it remains the stable unique key.
            For Each kv In _valueBoxes
                Dim isModello = String.Equals(kv.Key, "Modello", StringComparison.OrdinalIgnoreCase)
                ' Modello stays read-only unless the article is catalog-sourced; every other box
                ' becomes editable.
                If Not isModello OrElse _forceModelloChange Then
                    kv.Value.ReadOnly = False
                    kv.Value.BorderStyle = BorderStyle.FixedSingle
                    kv.Value.BackColor = BgCtrl
                End If
            Next
            _editing = True
            _btnEdit.Text = Localization.Loc.T("ArticleDetailsDialog_Btn_Save")
            Return
        End If

        ' ── Validate before saving ─────────────────────────────────────

        ' For catalog-sourced articles the Modello MUST be changed: the saving
        ' logic will prepend "CST_" to make it unique.
        If _forceModelloChange Then
            ' An empty Modello, or one equal to the original ignoring case (e.g. "ABC" retyped as
            ' "abc"), blocks the save and keeps edit mode.
            Dim modelloBox As TextBox = Nothing
            If _valueBoxes.TryGetValue("Modello", modelloBox) Then
                Dim modelloVal = modelloBox.Text.Trim()
                If modelloVal.Length = 0 OrElse
                   String.Equals(modelloVal, _originalModello, StringComparison.OrdinalIgnoreCase) Then
                    MessageBox.Show(
                        Localization.Loc.T("ArticleDetailsDialog_Msg_ModelloMustChange"),
                        Localization.Loc.T("ArticleDetailsDialog_Title_Edit"),
                        MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    modelloBox.Focus()
                    modelloBox.SelectAll()
                    Return
                End If
            End If
        End If

        ' Blank numeric fields are allowed. A value passes if it parses in either the invariant or
        ' the current culture, and NumberStyles.Any admits thousands separators, so "1,5" already
        ' passes the invariant check.
        For Each key In NumericKeys
            Dim box As TextBox = Nothing
            If _valueBoxes.TryGetValue(key, box) Then
                Dim val = box.Text.Trim()
                If val.Length > 0 Then
                    Dim dummy As Double
                    If Not Double.TryParse(val, NumberStyles.Any, CultureInfo.InvariantCulture, dummy) AndAlso
                       Not Double.TryParse(val, NumberStyles.Any, CultureInfo.CurrentCulture, dummy) Then
                        MessageBox.Show(Localization.Loc.T("ArticleDetailsDialog_Msg_InvalidNumber", key),
                                        Localization.Loc.T("ArticleDetailsDialog_Title_Edit"),
                                        MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        box.Focus()
                        Return
                    End If
                End If
            End If
        Next

        ' A snapshot of every box, including a read-only Modello, becomes the value set handed to
        ' the save.
        Dim values As New Dictionary(Of String, String)
        For Each kv In _valueBoxes
            values(kv.Key) = kv.Value.Text.Trim()
        Next

        Try
            ' False leaves the boxes editable. SaveArticleData shows its own message where it has
            ' one.
            If Not SaveArticleData(_codice, values) Then Return
        Catch ex As Exception
            MessageBox.Show(Localization.Loc.T("ArticleDetailsDialog_Msg_SaveError", ex.Message),
                            Localization.Loc.T("ArticleDetailsDialog_Title_Edit"),
                            MessageBoxButtons.OK, MessageBoxIcon.Hand)
            Return
        End Try

        ' Restores the read-only look from AddDetailRow only after a successful save.
        For Each kv In _valueBoxes
            kv.Value.ReadOnly = True
            kv.Value.BorderStyle = BorderStyle.None
            kv.Value.BackColor = BgDark
        Next
        _editing = False
        _btnEdit.Text = Localization.Loc.T("ArticleDetailsDialog_Btn_Edit")
    End Sub

    Private Function SaveArticleData(codice As String,
                                     values As Dictionary(Of String, String)) _
        As Boolean

        ' ── 1) AsOfferte + UseApi ─────────────────────────────────────
        If AppSettings.UseAsOfferte Then
            ' Offer mode through the API cannot save, so edit mode stays on after the notice.
            If AppSettings.AsOfferteUsesApi Then
                MessageBox.Show(Localization.Loc.T("ArticleDetailsDialog_Msg_ApiEditNotSupported"),
                                Localization.Loc.T("ArticleDetailsDialog_Title_Edit"),
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If

            ' Catalog-sourced article not yet persisted in an offer slot: buffer.
            ' The modified Modello (CST_xxx) is stored in the dictionary and
            ' will be applied when the block is inserted in the offer.
            If _bufferedMode Then
                ' Pending edits are keyed by file name, so an unsaved drawing cannot hold them.
                If String.IsNullOrEmpty(_document.FileName) Then
                    MessageBox.Show(Localization.Loc.T("ArticleDetailsDialog_Msg_SaveDrawingFirst"),
                                    Localization.Loc.T("ArticleDetailsDialog_Title_Edit"),
                                    MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return False
                End If
                ' Without a unique code there is no buffer key; the save fails without a message.
                If String.IsNullOrEmpty(_uniqueCode) Then Return False
                ' Stores the whole snapshot for this block. The next load overlays it onto the
                ' master baseline.
                PendingArticleEdits.SetOrUpdate(_document.FileName, _uniqueCode, values)
                Return True
            End If

            ' Catalog-sourced article already present in an offer slot: update DB.
            If _articoloIdx <= 0 Then Return False
            Using sql As New SqlConnection(AppSettings.AsOfferteConnectionString)
                sql.Open()
                MiniCADLicensing.OfferteRepository.UpdateOfferArticleDetail(sql, _articoloIdx, values, Nothing)
            End Using
            Return True
        End If

        ' ── 2) Full-catalog mode (no offer) ───────────────────────────
        Using sql As New SqlConnection(AppSettings.DatabaseConnectionString)
            ' Main-catalog save. Only the columns below and the language-1 description are
            ' written, so edits to other fields are not persisted in this mode.
            sql.Open()

            ' Blank or unparsable numeric fields are written as NULL.
            Using cmd As New SqlCommand(
                "UPDATE Articoli SET [2D]=@b2d, [3D]=@b3d, IMG01=@img, " &
                "DimL=@larg, DimH=@alt, DimP=@prof, ConsumoWatt=@kwatt " &
                "WHERE Codice = @codice", sql)
                cmd.Parameters.AddWithValue("@codice", codice)
                cmd.Parameters.AddWithValue("@b2d", GetVal(values, "AcadBlk2D"))
                cmd.Parameters.AddWithValue("@b3d", GetVal(values, "AcadBlk3D"))
                cmd.Parameters.AddWithValue("@img", GetVal(values, "Immagine"))
                cmd.Parameters.AddWithValue("@larg", NumOrDBNull(values, "Larghezza"))
                cmd.Parameters.AddWithValue("@alt", NumOrDBNull(values, "Altezza"))
                cmd.Parameters.AddWithValue("@prof", NumOrDBNull(values, "Profondità"))
                cmd.Parameters.AddWithValue("@kwatt", NumOrDBNull(values, "KWatt"))
                cmd.ExecuteNonQuery()
            End Using

            Dim newDesc = GetVal(values, "db_Italiano")

            ' Looks up the article by the same Codice; if there is none, the description step is
            ' skipped.
            Using cmd2 As New SqlCommand("SELECT ArticoloID FROM Articoli WHERE Codice = @codice", sql)
                cmd2.Parameters.AddWithValue("@codice", codice)
                Dim artID = cmd2.ExecuteScalar()

                If artID IsNot Nothing AndAlso Not Convert.IsDBNull(artID) Then
                    ' Update-or-insert, so an article that had no language-1 description row gets
                    ' one.
                    Using cmd3 As New SqlCommand(
                        "IF EXISTS (SELECT 1 FROM ArticoliDescrizioni " &
                        "WHERE ArticoloID=@id AND LinguaID=1) " &
                        "UPDATE ArticoliDescrizioni SET DescCorta=@desc " &
                        "WHERE ArticoloID=@id AND LinguaID=1 " &
                        "ELSE " &
                        "INSERT INTO ArticoliDescrizioni (ArticoloID, LinguaID, DescCorta) " &
                        "VALUES (@id, 1, @desc)", sql)
                        cmd3.Parameters.AddWithValue("@id", artID)
                        cmd3.Parameters.AddWithValue("@desc", newDesc)
                        cmd3.ExecuteNonQuery()
                    End Using
                End If
            End Using

        End Using
        Return True
    End Function

    Private Shared Function NumOrDBNull(values As Dictionary(Of String, String),
                                        key As String) As Object
        ' Blank text gives NULL. "12.5" parses invariantly to 12.5. "1,5" fails the invariant
        ' Float style, which has no thousands separator, and is then read in the current culture:
        ' 1.5 where the comma is the decimal mark, 15 where it groups thousands.
        Dim s As String = GetVal(values, key).Trim()
        If s.Length = 0 Then Return DBNull.Value
        Dim d As Double
        If Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
        If Double.TryParse(s, NumberStyles.Any, CultureInfo.CurrentCulture, d) Then Return d
        Return DBNull.Value
    End Function

    ' ── Helper di UI ─────────────────────────────────────────────────

    Private Sub AddDetailRow(x As Integer, y As Integer,
                              labelW As Integer, valueW As Integer,
                              key As String, value As String)
        ' Each row is a sub-grey "key:" label followed by a borderless read-only box; the box is
        ' registered so the edit logic can find it by key.
        Controls.Add(New Label With {
            .Text = key & ":",
            .Location = New Point(x, y + 2),
            .Width = labelW,
            .ForeColor = FgSub
        })
        Dim box As New TextBox With {
            .Text = value,
            .Location = New Point(x + labelW, y),
            .Width = valueW,
            .ReadOnly = True,
            .BorderStyle = BorderStyle.None,
            .BackColor = BgDark,
            .ForeColor = FgMain
        }
        Controls.Add(box)
        ' A repeated key replaces the earlier box in the map, but both boxes stay on the form.
        _valueBoxes(key) = box
    End Sub

    ''' <summary>
    ''' Plain caption; it is not registered in _valueBoxes, so it never becomes editable.
    ''' </summary>
    Private Sub AddLabel(text As String, x As Integer, y As Integer, w As Integer)
        Controls.Add(New Label With {
            .Text = text,
            .Location = New Point(x, y),
            .Width = w,
            .ForeColor = FgSub
        })
    End Sub

    Private Sub TryLoadImage(fileName As String)
        If String.IsNullOrWhiteSpace(fileName) Then Return
        Try
            ' Only the images folder is searched here, unlike the attachment double-click, which
            ' tries several folders.
            Dim basePath = AppSettings.ImagesBasePath
            If String.IsNullOrWhiteSpace(basePath) Then Return
            Dim fullPath = System.IO.Path.Combine(basePath, fileName)
            If System.IO.File.Exists(fullPath) Then
                ' Read all bytes through a stream to avoid the GDI+ error
                ' "A generic error occurred in GDI+" that can occur when GDI+
                ' locks the file while decoding the image.
                Dim imgBytes = System.IO.File.ReadAllBytes(fullPath)
                Dim ms = New System.IO.MemoryStream(imgBytes)
                _picImage.Image = Image.FromStream(ms)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Message-only layout at a fixed 380×110 with a single Close button; without an Edit button,
    ''' no save can be started.
    ''' </summary>
    Private Sub BuildNotFoundUI(codice As String, message As String)
        ClientSize = New Size(380, 110)
        Controls.Add(New Label With {
            .Text = message,
            .Location = New Point(14, 14),
            .Size = New Size(352, 50),
            .ForeColor = FgMain
        })
        Dim btnClose As New Button With {
            .Text = Localization.Loc.T("Common_Close"),
            .Location = New Point(280, 70),
            .Width = 86, .Height = 26,
            .DialogResult = DialogResult.OK,
            .BackColor = Color.FromArgb(55, 65, 80),
            .ForeColor = FgMain,
            .FlatStyle = FlatStyle.Flat
        }
        AcceptButton = btnClose
        Controls.Add(btnClose)
    End Sub

End Class
End Namespace
