' Modal form for editing an offer's customer header: company name, address, contacts, tax codes,
' price list and description. The constructor lays out one label-and-textbox row per field through
' AddRow, stacking rows 28 pixels apart. It then adds the price-list combo, the description and
' the buttons, and last copies any existing header into the controls. HeaderInfo builds a new
' object from the control values each time it is read, so the caller reads it after ShowDialog
' returns OK.
Imports MiniCAD.Localization
Imports MiniCADLicensing

Namespace MiniCAD.Commands
    Partial Friend Class IntestazioneOffertaDialog
        Inherits Form

        ''' <summary>
        ''' Every text field is trimmed and a new instance is built on each read, so changes to the
        ''' returned object do not reach the form. Listino falls back to "L01" when nothing is
        ''' selected.
        ''' </summary>
        Public ReadOnly Property HeaderInfo As OfferteRepository.OfferHeaderInfo
            Get
                Return New OfferteRepository.OfferHeaderInfo() With {
                    .RagioneSociale = _txtRagioneSociale.Text.Trim(),
                    .Indirizzo = _txtIndirizzo.Text.Trim(),
                    .CAP = _txtCAP.Text.Trim(),
                    .Localita = _txtLocalita.Text.Trim(),
                    .Provincia = _txtProvincia.Text.Trim(),
                    .Nazione = _txtNazione.Text.Trim(),
                    .Tel1 = _txtTel1.Text.Trim(),
                    .Tel2 = _txtTel2.Text.Trim(),
                    .Email = _txtEmail.Text.Trim(),
                    .PartitaIVA = _txtPartitaIVA.Text.Trim(),
                    .CodiceFiscale = _txtCodiceFiscale.Text.Trim(),
                    .Listino = If(_cmbListino.SelectedItem IsNot Nothing, _cmbListino.SelectedItem.ToString(), "L01"),
                    .Descrizione = _txtDescrizione.Text.Trim()
                }
            End Get
        End Property

        Public Sub New(current As OfferteRepository.OfferHeaderInfo)
            Text = Loc.T("IntestazioneOffertaDialog_Title")
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterParent
            ClientSize = New Size(478, 452)
            MaximizeBox = False
            MinimizeBox = False
            BackColor = Color.FromArgb(40, 40, 55)
            ForeColor = Color.White

            ' y is the top of the next row and grows by rowH per row. The eleven text rows sit at
            ' 14, 42 … 294, Listino at 322 and Descrizione at 350. The buttons go at 390, ending
            ' at 420, inside the 452-pixel client height.
            Dim y As Integer = 14
            Const rowH As Integer = 28

            ' The colon keeps each placement and its y advance on one line; the call order sets
            ' the on-screen order.
            _txtRagioneSociale = AddRow(Loc.T("IntestazioneOffertaDialog_Label_RagioneSociale"), y) : y += rowH
            _txtIndirizzo = AddRow(Loc.T("IntestazioneOffertaDialog_Label_Indirizzo"), y) : y += rowH
            _txtCAP = AddRow(Loc.T("IntestazioneOffertaDialog_Label_CAP"), y) : y += rowH
            _txtLocalita = AddRow(Loc.T("IntestazioneOffertaDialog_Label_Localita"), y) : y += rowH
            _txtProvincia = AddRow(Loc.T("IntestazioneOffertaDialog_Label_Provincia"), y) : y += rowH
            _txtNazione = AddRow(Loc.T("IntestazioneOffertaDialog_Label_Nazione"), y) : y += rowH
            _txtTel1 = AddRow(Loc.T("IntestazioneOffertaDialog_Label_Tel1"), y) : y += rowH
            _txtTel2 = AddRow(Loc.T("IntestazioneOffertaDialog_Label_Tel2"), y) : y += rowH
            _txtEmail = AddRow(Loc.T("IntestazioneOffertaDialog_Label_Email"), y) : y += rowH
            _txtPartitaIVA = AddRow(Loc.T("IntestazioneOffertaDialog_Label_PartitaIVA"), y) : y += rowH
            _txtCodiceFiscale = AddRow(Loc.T("IntestazioneOffertaDialog_Label_CodiceFiscale"), y) : y += rowH

            ' Listino — riga speciale con ComboBox
            Dim lblListino As New Label With {
                .Text = Loc.T("IntestazioneOffertaDialog_Label_Listino"),
                .Location = New Point(14, y + 3),
                .AutoSize = True,
                .ForeColor = Color.LightGray
            }
            ' DropDownList allows only the three listed values, with no free text.
            _cmbListino = New ComboBox With {
                .Location = New Point(154, y),
                .Width = 100,
                .DropDownStyle = ComboBoxStyle.DropDownList,
                .BackColor = Color.FromArgb(55, 55, 70),
                .ForeColor = Color.White
            }
            _cmbListino.Items.AddRange(New Object() {"L01", "L02", "L03"})
            ' New headers default to "L01".
            _cmbListino.SelectedIndex = 0
            Controls.AddRange({lblListino, _cmbListino})
            y += rowH

            ' Descrizione
            Dim lblDesc As New Label With {
                .Text = Loc.T("IntestazioneOffertaDialog_Label_Descrizione"),
                .Location = New Point(14, y + 3),
                .AutoSize = True,
                .ForeColor = Color.LightGray
            }
            _txtDescrizione = New TextBox With {
                .Location = New Point(154, y),
                .Width = 310,
                .BackColor = Color.FromArgb(55, 55, 70),
                .ForeColor = Color.White,
                .BorderStyle = BorderStyle.FixedSingle
            }
            Controls.AddRange({lblDesc, _txtDescrizione})
            ' Adds a 12-pixel gap before the buttons.
            y += rowH + 12

            ' Pulsanti
            Dim btnSave As New Button With {
                .Text = Loc.T("IntestazioneOffertaDialog_Button_Save"),
                .Location = New Point(286, y),
                .Width = 88, .Height = 30,
                .DialogResult = DialogResult.OK,
                .FlatStyle = FlatStyle.Flat,
                .BackColor = Color.FromArgb(55, 90, 145),
                .ForeColor = Color.White
            }

            Dim btnCancel As New Button With {
                .Text = Loc.T("Common_Cancel"),
                .Location = New Point(378, y),
                .Width = 88, .Height = 30,
                .DialogResult = DialogResult.Cancel,
                .FlatStyle = FlatStyle.Flat,
                .BackColor = Color.FromArgb(55, 55, 70),
                .ForeColor = Color.LightGray
            }
            btnSave.FlatAppearance.BorderColor = Color.FromArgb(80, 100, 130)
            btnCancel.FlatAppearance.BorderColor = Color.FromArgb(80, 100, 130)
            ' Enter saves and Escape cancels; each button's DialogResult closes the form.
            AcceptButton = btnSave
            CancelButton = btnCancel
            Controls.AddRange({btnSave, btnCancel})

            ' Pre-popola se abbiamo info correnti salvati
            If current IsNot Nothing Then
                ' Pre-fills only when an existing header was passed in; otherwise the fields stay
                ' blank and Listino stays "L01".
                _txtRagioneSociale.Text = current.RagioneSociale
                _txtIndirizzo.Text = current.Indirizzo
                _txtCAP.Text = current.CAP
                _txtLocalita.Text = current.Localita
                _txtProvincia.Text = current.Provincia
                _txtNazione.Text = current.Nazione
                _txtTel1.Text = current.Tel1
                _txtTel2.Text = current.Tel2
                _txtEmail.Text = current.Email
                _txtPartitaIVA.Text = current.PartitaIVA
                _txtCodiceFiscale.Text = current.CodiceFiscale
                _txtDescrizione.Text = current.Descrizione
                ' A Listino not among the three items, including Nothing, gives IndexOf -1 and
                ' falls back to the first item.
                Dim idx = _cmbListino.Items.IndexOf(current.Listino)
                _cmbListino.SelectedIndex = If(idx >= 0, idx, 0)
            End If
        End Sub

        ''' <summary>
        ''' Places a label at x 14, three pixels lower to line up with the text, and a textbox at x
        ''' 154. It adds both to Controls and returns the textbox so the constructor can keep it in
        ''' a field.
        ''' </summary>
        Private Function AddRow(labelText As String, y As Integer) As TextBox
            Dim lbl As New Label With {
                .Text = labelText,
                .Location = New Point(14, y + 3),
                .AutoSize = True,
                .ForeColor = Color.LightGray
            }
            Dim txt As New TextBox With {
                .Location = New Point(154, y),
                .Width = 310,
                .BackColor = Color.FromArgb(55, 55, 70),
                .ForeColor = Color.White,
                .BorderStyle = BorderStyle.FixedSingle
            }
            Controls.AddRange({lbl, txt})
            Return txt
        End Function
    End Class
End Namespace
