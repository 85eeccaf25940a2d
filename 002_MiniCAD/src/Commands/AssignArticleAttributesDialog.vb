' Dialog that collects a model text and an article code for an object and, when the catalog
' service is enabled, a destination folder plus optional extra article data. The constructor lays
' out the controls, loading the folder list once and building the hidden extra panel before the OK
' and Cancel buttons are placed below it. Picking a catalog article fills the read-only article
' box and records its index. The first OK press with no article chosen but a model typed expands
' the dialog to show the extra fields instead of closing; the next press closes it. The caller
' then reads the trimmed texts, the indexes and ExtraData.
Imports MiniCAD.Drawing
Imports MiniCAD.Forms
Imports MiniCADLicensing

Namespace MiniCAD.Commands

    ' =========================================================================
    '  AssignArticleAttributesDialog
    ' -------------------------------------------------------------------------
    '  Form semplice per assegnare attributi articolo a un oggetto specifico.
    ' =========================================================================
    Friend Class AssignArticleAttributesDialog
        Inherits Form

        Private _txtModel   As TextBox
        Private _txtArticle As TextBox
        ''' <summary>
        ''' Created only when UseAsOfferte is on; stays Nothing otherwise, which DestFolderIdx and
        ''' RefreshDestFolders check before use.
        ''' </summary>
        Private _cmbDestFolder As ComboBox   ' cartella INSERT (AS_CATEGORIA = 'Extra')
        ''' <summary>
        ''' Zero means no article was chosen in the AsOfferte selector; OnOkClick treats any value
        ''' up to zero as "no source article" and offers the extra panel instead.
        ''' </summary>
        Private _sourceArticoloIdx As Integer = 0   ' AS_IDX dell'articolo copiato

        Private _btnOk As Button
        Private _btnCancel As Button

        ' ── Pannello Extra (mostrato solo per creazione articolo) ─────────────
        Private _pnlExtra As Panel
        ''' <summary>
        ''' Set once by ExpandForExtra and never cleared; it decides whether ExtraData returns data
        ''' and lets the second OK press close the dialog.
        ''' </summary>
        Private _extraExpanded As Boolean = False
        ''' <summary>
        ''' Top of the OK/Cancel row before expansion; ExpandForExtra places the extra panel here so
        ''' it takes the buttons' old slot.
        ''' </summary>
        Private _collapsedButtonsY As Integer
        ''' <summary>
        ''' Tall enough for the last field row at Y 214 and the browse button reaching Y 235 inside
        ''' the panel.
        ''' </summary>
        Private Const ExtraPanelHeight As Integer = 252

        ' ── Campi extra ───────────────────────────────────────────────────────
        Private _txtDescr, _txtMarca, _txtForn, _txtAlim As TextBox
        Private _txtImg, _txtPeso, _txtKcal, _txtKwatt   As TextBox
        Private _txtLarg, _txtProf, _txtAlt              As TextBox

        ' ── Risultati pubblici ────────────────────────────────────────────────
        Public ReadOnly Property ModelText As String
            Get
                ' Trimmed on every read, so surrounding spaces typed by the user never reach the
                ' caller.
                Return _txtModel.Text.Trim()
            End Get
        End Property

        Public ReadOnly Property ArticleCode As String
            Get
                ' The box is read-only, so its text comes from the constructor argument or from
                ' OnPickArticle.
                Return _txtArticle.Text.Trim()
            End Get
        End Property

        ''' <summary>AS_IDX dell'articolo selezionato nel catalogo principale.</summary>
        Public ReadOnly Property SourceArticoloIdx As Integer
            Get
                Return _sourceArticoloIdx
            End Get
        End Property

        ''' <summary>IDX della sotto-cartella INSERT (AS_CATEGORIA 'Extra' o nuovo figlio).</summary>
        Public ReadOnly Property DestFolderIdx As Integer
            Get
                ' Returns 0 when the folder combo was never created or nothing is selected;
                ' OnNewFolder also uses this value as the parent of a new folder.
                If _cmbDestFolder Is Nothing OrElse _cmbDestFolder.SelectedValue Is Nothing Then Return 0
                ' SelectedValue holds the Idx member because RefreshDestFolders sets ValueMember
                ' to "Idx".
                Return CInt(_cmbDestFolder.SelectedValue)
            End Get
        End Property

        ''' <summary>Dati extra da inserire nel DB; Nothing se il pannello non è stato espanso.</summary>
        Public ReadOnly Property ExtraData As AsOfferteRepository.ExtraArticoloData
            Get
                ' Without expansion the caller gets Nothing, so an untouched extra panel can be
                ' told apart from one left blank.
                If Not _extraExpanded Then Return Nothing
                ' Every field is trimmed; empty boxes give empty strings, not Nothing.
                Return New AsOfferteRepository.ExtraArticoloData With {
                    .DbItaliano   = _txtDescr.Text.Trim(),
                    .Marca        = _txtMarca.Text.Trim(),
                    .Fornitore    = _txtForn.Text.Trim(),
                    .Immagine     = _txtImg.Text.Trim(),
                    .Alimentazione= _txtAlim.Text.Trim(),
                    .Peso         = _txtPeso.Text.Trim(),
                    .KCal         = _txtKcal.Text.Trim(),
                    .KWatt        = _txtKwatt.Text.Trim(),
                    .Larghezza    = _txtLarg.Text.Trim(),
                    .Profondita   = _txtProf.Text.Trim(),
                    .Altezza      = _txtAlt.Text.Trim()
                }
            End Get
        End Property

        ''' <summary>
        ''' Null initial values become empty strings. The layout height depends on UseAsOfferte: 190
        ''' pixels without the folder row, 258 with it.
        ''' </summary>
        Public Sub New(initialModel As String, initialArticle As String)
            Text = Localization.Loc.T("AssignArticleAttributesCommand_Dialog_Title")
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterParent
            ClientSize = New Size(520, 190)
            MaximizeBox = False
            MinimizeBox = False
            BackColor = Color.FromArgb(40, 40, 55)
            ForeColor = Color.White

            ' ── Modello ──────────────────────────────────────────────────────
            Dim lblModel = New Label With {
                .Text = Localization.Loc.T("AssignArticleAttributesCommand_Label_Model"),
                .Location = New Point(14, 18), .AutoSize = True,
                .ForeColor = Color.LightGray
            }
            _txtModel = New TextBox With {
                .Location = New Point(180, 15), .Width = 320,
                .Text = If(initialModel, ""),
                .BackColor = Color.FromArgb(55, 55, 70),
                .ForeColor = Color.White, .BorderStyle = BorderStyle.FixedSingle
            }

            ' ── Articolo (da catalogo, solo lettura + bottone) ───────────────
            Dim lblArt = New Label With {
                .Text = Localization.Loc.T("AssignArticleAttributesCommand_Label_ArticleFromCatalog"),
                .Location = New Point(14, 60), .AutoSize = True,
                .ForeColor = Color.LightGray
            }
            ' Read-only so the article can only be set through the Choose button and its selector.
            _txtArticle = New TextBox With {
                .Location = New Point(14, 84), .Width = 380,
                .Text = If(initialArticle, ""),
                .ReadOnly = True,
                .BackColor = Color.FromArgb(48, 48, 62),
                .ForeColor = Color.White, .BorderStyle = BorderStyle.FixedSingle
            }
            Dim btnPick = New Button With {
                .Text = Localization.Loc.T("AssignArticleAttributesCommand_Button_Choose"), .Location = New Point(402, 82), .Width = 100, .Height = 26,
                .FlatStyle = FlatStyle.Flat, .BackColor = Color.FromArgb(55, 90, 145),
                .ForeColor = Color.White
            }
            btnPick.FlatAppearance.BorderColor = Color.FromArgb(80, 100, 130)
            ' OnPickArticle may also fill the model box and set the source article index.
            AddHandler btnPick.Click, AddressOf OnPickArticle

            Dim hint = New Label With {
                .Text = Localization.Loc.T("AssignArticleAttributesCommand_Hint_NoArticleLink"),
                .Location = New Point(14, 116), .AutoSize = True,
                .ForeColor = Color.FromArgb(140, 160, 190),
                .Font = New Font("Segoe UI", 8.0F)
            }

            ' ── Cartella destinazione articoli Extra (solo AsOfferte) ─────────
            Dim btnDone As Integer = 146   ' Y dei bottoni OK/Annulla (default)
            ' The folder row is added only for the AsOfferte catalog; it pushes the buttons from Y
            ' 146 to Y 214 and grows the form to 258 pixels.
            If AppSettings.UseAsOfferte Then
                Dim lblFolder = New Label With {
                    .Text      = Localization.Loc.T("AssignArticleAttributesCommand_Label_SaveExtraFolder"),
                    .Location  = New Point(14, 150), .AutoSize = True,
                    .ForeColor = Color.LightGray
                }
                _cmbDestFolder = New ComboBox With {
                    .Location         = New Point(14, 174), .Width = 380,
                    .DropDownStyle    = ComboBoxStyle.DropDownList,
                    .BackColor        = Color.FromArgb(55, 55, 70),
                    .ForeColor        = Color.White,
                    .FlatStyle        = FlatStyle.Flat
                }
                Dim btnNewFolder = New Button With {
                    .Text      = Localization.Loc.T("AssignArticleAttributesCommand_Button_NewFolder"),
                    .Location  = New Point(402, 172), .Width = 100, .Height = 26,
                    .FlatStyle = FlatStyle.Flat,
                    .BackColor = Color.FromArgb(55, 90, 145),
                    .ForeColor = Color.White
                }
                btnNewFolder.FlatAppearance.BorderColor = Color.FromArgb(80, 100, 130)
                AddHandler btnNewFolder.Click, AddressOf OnNewFolder

                Me.Controls.AddRange(New Control() {lblFolder, _cmbDestFolder, btnNewFolder})
                btnDone = 214
                ClientSize = New Size(520, 258)
                ' Loads folders while the form is being built; a read failure shows a warning here
                ' and leaves the combo empty, so DestFolderIdx returns 0.
                RefreshDestFolders(0)   ' carica la lista all'apertura
            End If

            ' Salva Y bottoni per il toggle espansione
            _collapsedButtonsY = btnDone

            ' ── Crea pannello extra (inizialmente nascosto) ───────────────────
            BuildExtraPanel(btnDone)

            ' ── OK / Annulla (posizione dinamica) ────────────────────────────
            _btnOk = New Button With {
                .Text = Localization.Loc.T("Common_OK"), .Location = New Point(290, btnDone), .Width = 120, .Height = 30,
                .BackColor = Color.FromArgb(55, 90, 145),
                .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat
            }
            _btnCancel = New Button With {
                .Text = Localization.Loc.T("Common_Cancel"), .Location = New Point(418, btnDone), .Width = 90, .Height = 30,
                .DialogResult = DialogResult.Cancel,
                .BackColor = Color.FromArgb(55, 55, 70),
                .ForeColor = Color.LightGray, .FlatStyle = FlatStyle.Flat
            }
            _btnOk.FlatAppearance.BorderColor = Color.FromArgb(80, 100, 130)
            _btnCancel.FlatAppearance.BorderColor = Color.FromArgb(80, 100, 130)
            ' OK has no DialogResult of its own, so the form stays open until OnOkClick sets one;
            ' this is what allows the first press to expand the form.
            AddHandler _btnOk.Click, AddressOf OnOkClick
            ' Enter goes through OnOkClick too, so it can expand the dialog as well as confirm it.
            Me.AcceptButton = _btnOk
            ' Escape uses the Cancel button, whose DialogResult closes the dialog without going
            ' through OnOkClick.
            Me.CancelButton = _btnCancel

            Me.Controls.AddRange(New Control() {
                lblModel, _txtModel,
                lblArt, _txtArticle, btnPick, hint,
                _pnlExtra, _btnOk, _btnCancel
            })
        End Sub

        ' ── Costruisce il pannello extra con campi organizzati ───────────────
        Private Sub BuildExtraPanel(topY As Integer)
            ' Width comes from ClientSize at call time, 520, so the panel spans the full form; it
            ' starts hidden at the collapsed button row.
            _pnlExtra = New Panel With {
                .Location  = New Point(0, topY),
                .Size      = New Size(ClientSize.Width, ExtraPanelHeight),
                .Visible   = False,
                .BackColor = Color.FromArgb(36, 36, 50)
            }

            ' Intestazione interna
            Dim hdr = New Label With {
                .Text      = Localization.Loc.T("AssignArticleAttributesCommand_Header_CompleteRegistry"),
                .Location  = New Point(12, 6), .AutoSize = True,
                .ForeColor = Color.FromArgb(150, 200, 255),
                .Font      = New Font("Segoe UI", 9.0F, FontStyle.Bold)
            }
            _pnlExtra.Controls.Add(hdr)

            ' ── Colonna sinistra (LBL_X=12, LBL_W=95, INPUT_X=110)
            '    Colonna destra  (LBL_X=270, LBL_W=90, INPUT_X=362, INPUT_W=140) ─
            _txtDescr = AddField(_pnlExtra, Localization.Loc.T("AssignArticleAttributesCommand_Field_ShortDescr"), 12, 95, 110, 34,  392)
            _txtMarca = AddField(_pnlExtra, Localization.Loc.T("AssignArticleAttributesCommand_Field_Brand"), 12, 95, 110,  64, 150)
            _txtForn  = AddField(_pnlExtra, Localization.Loc.T("AssignArticleAttributesCommand_Field_Supplier"), 270, 90, 362,  64, 140)
            _txtAlim  = AddField(_pnlExtra, Localization.Loc.T("AssignArticleAttributesCommand_Field_Power"), 12, 95, 110,  94, 150)
            _txtPeso  = AddField(_pnlExtra, Localization.Loc.T("AssignArticleAttributesCommand_Field_Weight"), 270, 90, 362,  94, 140)
            _txtKcal  = AddField(_pnlExtra, Localization.Loc.T("AssignArticleAttributesCommand_Field_KCal"), 12, 95, 110, 124, 150)
            _txtKwatt = AddField(_pnlExtra, Localization.Loc.T("AssignArticleAttributesCommand_Field_KWatt"), 270, 90, 362,  124, 140)
            _txtLarg  = AddField(_pnlExtra, Localization.Loc.T("AssignArticleAttributesCommand_Field_Width"), 12, 95, 110, 154, 150)
            _txtProf  = AddField(_pnlExtra, Localization.Loc.T("AssignArticleAttributesCommand_Field_Depth"), 270, 90, 362,  154, 140)
            _txtAlt   = AddField(_pnlExtra, Localization.Loc.T("AssignArticleAttributesCommand_Field_Height"), 12, 95, 110, 184, 150)
            ' Width 320 from X 110 ends at 430, leaving room for the browse button at X 438.
            _txtImg   = AddField(_pnlExtra, Localization.Loc.T("AssignArticleAttributesCommand_Field_Image"), 12, 95, 110, 214, 320)

            ' ── Pulsante Sfoglia per l'immagine ─────────────────────────────
            Dim btnBrowse = New Button With {
                .Text      = Localization.Loc.T("AssignArticleAttributesCommand_Button_Browse"), .Location = New Point(438, 213), .Width = 64, .Height = 22,
                .FlatStyle = FlatStyle.Flat,
                .BackColor = Color.FromArgb(55, 90, 145),
                .ForeColor = Color.White,
                .Font      = New Font("Segoe UI", 8.0F)
            }
            btnBrowse.FlatAppearance.BorderColor = Color.FromArgb(80, 100, 130)
            AddHandler btnBrowse.Click, AddressOf OnPickImage
            _pnlExtra.Controls.Add(btnBrowse)
        End Sub

        ' ── Aggiunge una coppia Label + TextBox al pannello ──────────────────
        Private Shared Function AddField(panel As Panel, caption As String,
                                         lblX As Integer, lblW As Integer,
                                         inputX As Integer, inputY As Integer,
                                         inputW As Integer) As TextBox
            ' The label sits 3 pixels below the text box top so its text lines up with the text
            ' inside the box.
            Dim lbl = New Label With {
                .Text      = caption,
                .Location  = New Point(lblX, inputY + 3),
                .Size      = New Size(lblW, 18),
                .ForeColor = Color.LightGray,
                .Font      = New Font("Segoe UI", 8.0F)
            }
            Dim txt = New TextBox With {
                .Location    = New Point(inputX, inputY), .Width = inputW,
                .BackColor   = Color.FromArgb(55, 55, 70),
                .ForeColor   = Color.White,
                .BorderStyle = BorderStyle.FixedSingle
            }
            panel.Controls.Add(lbl)
            panel.Controls.Add(txt)
            ' The text box is returned so the caller can keep it in a field; the label is only
            ' owned by the panel.
            Return txt
        End Function

        ' ── Handler pulsante OK ───────────────────────────────────────────────
        Private Sub OnOkClick(sender As Object, e As EventArgs)
            ' Example: AsOfferte on, no article picked, extra panel closed and model "ABC" typed,
            ' so the first press expands. With an empty model, a picked article or the panel
            ' already open, the press closes with OK.
            If AppSettings.UseAsOfferte AndAlso _sourceArticoloIdx <= 0 AndAlso
               Not _extraExpanded AndAlso Not String.IsNullOrWhiteSpace(_txtModel.Text) Then
                ExpandForExtra()
            Else
                ' Setting DialogResult on a modal form closes it and returns OK to the caller of
                ' ShowDialog.
                DialogResult = System.Windows.Forms.DialogResult.OK
            End If
        End Sub

        ' ── Espande il dialog per mostrare il pannello extra ─────────────────
        Private Sub ExpandForExtra()
            _extraExpanded = True
            _btnOk.Text = Localization.Loc.T("AssignArticleAttributesCommand_Button_CreateArticle")
            ' Only reachable with UseAsOfferte on, so this Y is 214. The panel then runs from 214
            ' to 466, the buttons move to 476, and the client height becomes 476 + 30 + 12 = 518.
            _pnlExtra.Location = New Point(0, _collapsedButtonsY)
            _pnlExtra.Visible  = True

            ' Riposiziona i pulsanti e ridimensiona la form
            Dim btnY = _pnlExtra.Bottom + 10
            ' Both buttons share the row 10 pixels below the panel; the form is then grown by
            ' button height 30 plus a 12-pixel margin.
            _btnOk.Top     = btnY
            _btnCancel.Top = btnY
            ClientSize = New Size(ClientSize.Width, btnY + 30 + 12)

            ' Focus sul primo campo descrizione
            _txtDescr.Focus()
        End Sub

        ' ── Apre un dialog per scegliere l'immagine e converte il path in relativo ──
        Private Sub OnPickImage(sender As Object, e As EventArgs)
            Using dlg As New OpenFileDialog()
                dlg.Title = Localization.Loc.T("AssignArticleAttributesCommand_Dlg_PickImageTitle")
                ' The filter string alternates description and pattern, so the localized texts
                ' must be joined in this pair order.
                dlg.Filter = String.Join("|",
                    Localization.Loc.T("AssignArticleAttributesCommand_Filter_Images"),
                    "*.jpg;*.jpeg;*.png;*.bmp;*.gif",
                    Localization.Loc.T("AssignArticleAttributesCommand_Filter_AllFiles"),
                    "*.*")

                Dim imgBase = AppSettings.ImagesBasePath
                ' The start folder is set only when the base path exists; the base is still passed
                ' on for relativizing even when it doesn't.
                If Not String.IsNullOrWhiteSpace(imgBase) AndAlso System.IO.Directory.Exists(imgBase) Then
                    dlg.InitialDirectory = imgBase
                End If

                If dlg.ShowDialog(Me) = DialogResult.OK Then
                    ' Converte path assoluto → relativo rispetto a Immagini Base
                    _txtImg.Text = MakeImageRelative(imgBase, dlg.FileName)
                End If
            End Using
        End Sub

        ' ── Converte un path assoluto in path relativo rispetto ad una base ──────────
        ' Se il file è sotto basePath: restituisce il path relativo (es. "Folder\img.jpg")
        ' Altrimenti: restituisce il path assoluto inalterato
        Private Shared Function MakeImageRelative(imgBase As String, fullPath As String) As String
            ' Trailing separators are removed so the boundary check below tests the character
            ' right after the base.
            Dim base = If(imgBase, "").TrimEnd("\"c, "/"c)
            ' Matching ignores case and also requires a separator or the end of the string after
            ' the base. Example with base "C:\Img": "C:\Img\Sub\a.jpg" gives "Sub\a.jpg", but
            ' "C:\Img2\a.jpg" fails because the next character is '2', so it stays absolute. An
            ' empty base always leaves the path absolute.
            If base.Length > 0 AndAlso fullPath.StartsWith(base, StringComparison.OrdinalIgnoreCase) AndAlso
               (fullPath.Length = base.Length OrElse fullPath(base.Length) = "\"c OrElse fullPath(base.Length) = "/"c) Then
                ' Il file è sotto la base → salva come relativo (senza backslash iniziale)
                Return fullPath.Substring(base.Length).TrimStart("\"c, "/"c)
            Else
                ' Path di rete o altro disco → salva assoluto così com'è
                Return fullPath
            End If
        End Function

        ' ── Ricarica la ComboBox delle cartelle Extra e seleziona l'Idx indicato ──
        Private Sub RefreshDestFolders(selectIdx As Integer)
            ' Nothing to reload when the folder row was not built, meaning UseAsOfferte is off.
            If _cmbDestFolder Is Nothing Then Return
            Try
                Dim folders As List(Of AsOfferteRepository.ExtraFolder)
                If AppSettings.AsOfferteUsesApi Then
                    ' ── Via REST API (Firebird) ──────────────────────────────────
                    Dim li = MiniCAD.Licensing.LicenseGate.CurrentLicense
                    ' The API path uses the current license's key, table name and client code; the
                    ' SQL path opens its own connection, which is closed on leaving the Using
                    ' block.
                    folders = MiniCADLicensing.AcadSelectorApiClient.GetExtraFolders(
                        AppSettings.AsOfferteApiBaseUrl, li.ApiKey, li.TableName, li.CodiceCliente)
                Else
                    ' ── Via SQL locale diretto (SQL Server) ──────────────────────
                    Using conn As SqlClient.SqlConnection = New SqlClient.SqlConnection(AppSettings.AsOfferteConnectionString)
                        conn.Open()
                        folders = AsOfferteRepository.GetExtraFolders(conn)
                    End Using
                End If
                ' The data source is bound first and DisplayMember and ValueMember next, so
                ' SelectedValue below is matched against Idx.
                _cmbDestFolder.DataSource    = folders
                _cmbDestFolder.DisplayMember = "Display"
                _cmbDestFolder.ValueMember   = "Idx"
                ' With 0 the selection is left as the binding sets it; otherwise the given folder,
                ' such as one just created, is selected.
                If selectIdx <> 0 Then _cmbDestFolder.SelectedValue = selectIdx
            Catch ex As Exception
                ' Any failure from either source only shows a warning; the combo keeps its
                ' previous list.
                MessageBox.Show(Localization.Loc.T("AssignArticleAttributesCommand_Msg_ExtraFoldersReadFailed", ex.Message),
                               Localization.Loc.T("AssignArticleAttributesCommand_Caption_Extra"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Sub

        Private Sub OnNewFolder(sender As Object, e As EventArgs)
            ' InputBox returns an empty string when cancelled, so a cancel and a blank name both
            ' end here without a call to the database or API.
            Dim nome = InputBox(Localization.Loc.T("AssignArticleAttributesCommand_InputBox_NewFolderPrompt"),
                                       Localization.Loc.T("AssignArticleAttributesCommand_InputBox_NewFolderTitle"), "").Trim()
            If String.IsNullOrWhiteSpace(nome) Then Return
            Try
                Dim newIdx As Integer
                If AppSettings.AsOfferteUsesApi Then
                    ' ── Via REST API (Firebird) ──────────────────────────────────
                    Dim li = MiniCAD.Licensing.LicenseGate.CurrentLicense
                    ' The currently selected folder becomes the parent, and 0 is passed as is when
                    ' nothing is selected.
                    newIdx = MiniCADLicensing.AcadSelectorApiClient.CreateExtraFolder(
                        AppSettings.AsOfferteApiBaseUrl, li.ApiKey, li.TableName, li.CodiceCliente,
                        Me.DestFolderIdx, nome)
                Else
                    ' ── Via SQL locale diretto (SQL Server) ──────────────────────
                    Using conn As SqlClient.SqlConnection = New SqlClient.SqlConnection(AppSettings.AsOfferteConnectionString)
                        conn.Open()
                        Dim parentFolderIdx = Me.DestFolderIdx
                        ' With no selection, the SQL path puts the new folder under the Extra
                        ' root, which GetOrCreateExtraRootIdx finds or creates first.
                        If parentFolderIdx = 0 Then
                            parentFolderIdx = AsOfferteRepository.GetOrCreateExtraRootIdx(conn)
                        End If
                        newIdx = AsOfferteRepository.InsertFamiglia(conn, parentFolderIdx, nome)
                    End Using
                End If
                ' Reloads the list and selects the new folder; on failure the list is not reloaded
                ' and an error is shown.
                RefreshDestFolders(newIdx)
            Catch ex As Exception
                MessageBox.Show(Localization.Loc.T("AssignArticleAttributesCommand_Msg_FolderCreateError", ex.Message),
                               Localization.Loc.T("AssignArticleAttributesCommand_Caption_Extra"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Sub

        Private Sub OnPickArticle(sender As Object, e As EventArgs)
            Dim selected As String = Nothing
            If AppSettings.UseAsOfferte Then
                ' The AsOfferte selector also gives the article index; it is stored whether or not
                ' the returned model text is blank, and is left unchanged if the user cancels.
                Using selector As New AsOfferteSelectorForm()
                    If selector.ShowDialog(Me) = DialogResult.OK Then
                        selected            = selector.SelectedModello
                        _sourceArticoloIdx  = selector.SelectedArticoloIdx
                    End If
                End Using
            Else
                Using selector As New CatalogoSelectorForm()
                    If selector.ShowDialog(Me) = DialogResult.OK Then
                        ' The plain catalog gives a code; when the code is blank the description
                        ' is used instead.
                        selected = selector.SelectedCodice
                        If String.IsNullOrWhiteSpace(selected) Then
                            selected = selector.SelectedDescrizione
                        End If
                    End If
                End Using
            End If
            ' A blank or cancelled choice leaves both text boxes as they were.
            If Not String.IsNullOrWhiteSpace(selected) Then
                _txtArticle.Text = selected
                ' The model is filled from the article only when empty, so a model the user typed
                ' is never overwritten.
                If String.IsNullOrWhiteSpace(_txtModel.Text) Then
                    _txtModel.Text = selected
                End If
            End If
        End Sub

    End Class

End Namespace
