' Three modal dialogs with the same dark styling edit an existing entity in place. Each one stacks
' rows from the top with a running y offset and sets the client height from the final y. No values
' reach the entity while the dialog is open. They are copied only in OnFormClosing, and only when
' DialogResult is OK, so any other close leaves the entity unchanged. Numeric fields are trimmed,
' commas become dots, and the text is parsed with the invariant culture. A value that fails to
' parse or is out of range is skipped without any message, and the old value stays.
Imports MiniCAD.Drawing

Namespace MiniCAD.Drawing

    ''' <summary>Dialog per le proprietà generiche di una polilinea/spline/arco: Layer + Colore + LineWeight + LineType.</summary>
    Friend Class EntityPropertiesDialog
        Inherits Form

        ''' <summary>
        ''' The entity being edited. The constructor only reads it, and OnFormClosing is the only
        ''' place that writes to it.
        ''' </summary>
        Private ReadOnly _entity As Entities.EntityBase
        Private _cboLayer As ComboBox
        Private _btnColor As Button
        Private _tbWeight As TextBox
        Private _cboLineType As ComboBox
        ' Colore scelto dall'utente, distinto da _entity.EntityColor finché non si preme OK.
        Private _pickedColor As Color
        ''' <summary>
        ''' These are the only line types offered. If the entity has a line type outside this list,
        ''' the first entry is shown instead. For example, "PHANTOM" would show as CONTINUOUS and be
        ''' saved as CONTINUOUS on OK when appearance editing is enabled.
        ''' </summary>
        Private Shared ReadOnly LineTypes() As String = New String() {"CONTINUOUS", "DASHED", "DASHDOT", "CENTER", "HIDDEN"}

        ''' <summary>Costruisce il dialog popolando riga per riga i controlli di edit.</summary>
        Public Sub New(entity As Entities.EntityBase, doc As DrawingDocument)
            _entity = entity
            ' Starting from the entity's own colour means that pressing OK without opening the
            ' colour picker writes back the same colour.
            _pickedColor = entity.EntityColor

            ' Titolo finestra (mostra il tipo di entità).
            Me.Text = Localization.Loc.T("EntityPropertiesDialog_Title", entity.EntityType())
            Me.FormBorderStyle = FormBorderStyle.FixedDialog
            Me.StartPosition = FormStartPosition.CenterParent
            Me.MaximizeBox = False : Me.MinimizeBox = False
            Me.BackColor = Color.FromArgb(40, 40, 55)
            Me.ForeColor = Color.White

            ' y is the top of the current row. Labels sit at y+2 and editors at y-2 or y-3 so they
            ' line up visually. Each row then moves y down by 30 or 34 pixels.
            Dim y As Integer = 14
            ' Riga Layer: combo dei layer correnti; preseleziona quello dell'entità.
            AddLabel(Localization.Loc.T("EntityPropertiesDialog_Label_Layer"), 110, y)
            _cboLayer = New ComboBox() With {.Location = New Point(122, y - 2), .Width = 200, .DropDownStyle = ComboBoxStyle.DropDownList, .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.White}
            For Each lname As String In doc.Layers.Keys
                _cboLayer.Items.Add(lname)
            Next
            ' FindStringExact returns -1 when the entity's layer is not among the document's
            ' layers. In that case the first layer is selected, so OK moves the entity to that
            ' layer. If the document has no layers, the index stays -1 and OnFormClosing leaves
            ' the layer alone.
            Dim idx As Integer = _cboLayer.FindStringExact(entity.Layer)
            _cboLayer.SelectedIndex = If(idx >= 0, idx, If(_cboLayer.Items.Count > 0, 0, -1))
            Me.Controls.Add(_cboLayer)
            y += 30

            ' Riga Colore: bottone che apre ColorDialog.
            Dim appEnabled As Boolean = entity.SupportsAppearanceEdit
            AddLabel(Localization.Loc.T("EntityPropertiesDialog_Label_Color"), 110, y)
            _btnColor = New Button() With {.Location = New Point(122, y - 3), .Width = 200, .Height = 26, .BackColor = _pickedColor, .FlatStyle = FlatStyle.Flat, .Enabled = appEnabled, .Text = ""}
            _btnColor.FlatAppearance.BorderColor = Color.FromArgb(90, 90, 110)
            ' The picker opens on the colour chosen so far. Cancelling the picker keeps the
            ' earlier choice, and the button's background serves as the preview.
            AddHandler _btnColor.Click, Sub(s, ev)
                                            Using dlg As New ColorDialog()
                                                dlg.Color = _pickedColor
                                                dlg.FullOpen = True
                                                If dlg.ShowDialog(Me) = DialogResult.OK Then
                                                    _pickedColor = dlg.Color
                                                    _btnColor.BackColor = _pickedColor
                                                End If
                                            End Using
                                        End Sub
            Me.Controls.Add(_btnColor)
            y += 34

            ' Riga LineWeight: textbox numerica (in mm).
            AddLabel(Localization.Loc.T("EntityPropertiesDialog_Label_LineWeight"), 110, y)
            ' The weight is shown with two decimals in the invariant culture, so 0.35 appears as
            ' "0.35" whatever the system locale.
            _tbWeight = New TextBox() With {.Location = New Point(122, y - 2), .Width = 200, .Text = entity.LineWeight.ToString("F2", Globalization.CultureInfo.InvariantCulture), .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.White, .BorderStyle = BorderStyle.FixedSingle, .Enabled = appEnabled}
            Me.Controls.Add(_tbWeight)
            y += 30

            ' Riga LineType: combo con i tipi standard.
            AddLabel(Localization.Loc.T("EntityPropertiesDialog_Label_LineType"), 110, y)
            _cboLineType = New ComboBox() With {.Location = New Point(122, y - 2), .Width = 200, .DropDownStyle = ComboBoxStyle.DropDownList, .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.White, .Enabled = appEnabled}
            For Each lt In LineTypes : _cboLineType.Items.Add(lt) : Next
            Dim ti As Integer = _cboLineType.FindStringExact(entity.LineType)
            ' With no match, index 0 (CONTINUOUS) is selected instead of leaving the combo empty.
            _cboLineType.SelectedIndex = If(ti >= 0, ti, 0)
            Me.Controls.Add(_cboLineType)
            y += 34

            ' Avviso informativo se l'entità non ha apparenza applicabile (testo/dimensioni).
            If Not appEnabled Then
                Me.Controls.Add(New Label() With {.Text = Localization.Loc.T("EntityPropertiesDialog_Msg_AppearanceNotApplicable"), .Location = New Point(12, y), .Size = New Size(310, 32), .ForeColor = Color.Gray})
                y += 36
            End If

            ' Bottoni OK/Annulla.
            Dim btnOK As New Button() With {.Text = Localization.Loc.T("Common_OK"), .Location = New Point(154, y + 4), .Width = 80, .DialogResult = DialogResult.OK, .BackColor = Color.FromArgb(55, 90, 145), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
            Dim btnCancel As New Button() With {.Text = Localization.Loc.T("Common_Cancel"), .Location = New Point(238, y + 4), .Width = 84, .DialogResult = DialogResult.Cancel, .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.LightGray, .FlatStyle = FlatStyle.Flat}
            Me.AcceptButton = btnOK
            Me.CancelButton = btnCancel
            Me.Controls.AddRange(New Control() {btnOK, btnCancel})
            ' The buttons sit at y+4 and are about 23 pixels tall, so y+44 leaves a margin below
            ' them.
            Me.ClientSize = New Size(334, y + 44)
        End Sub

        ''' <summary>Aggiunge una Label posizionata nella riga corrispondente all'Y specificato.</summary>
        Private Sub AddLabel(text As String, labelW As Integer, y As Integer)
            ' labelW stops a long label from running under the editors, which start at x=122.
            Me.Controls.Add(New Label() With {.Text = text, .Location = New Point(12, y + 2), .Width = labelW, .ForeColor = Color.LightGray})
        End Sub

        ''' <summary>Alla chiusura con OK applica all'entità i valori inseriti nel dialog.</summary>
        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            ' Copying values here lets both the OK button and the Enter key (through AcceptButton)
            ' apply the edits by the same path.
            If Me.DialogResult = DialogResult.OK Then
                If _cboLayer.SelectedItem IsNot Nothing Then _entity.Layer = _cboLayer.SelectedItem.ToString()
                ' This checks the entity again rather than the controls' Enabled state. Disabled
                ' controls hold the entity's own values anyway.
                If _entity.SupportsAppearanceEdit Then
                    _entity.EntityColor = _pickedColor
                    Dim w As Double
                    ' "0,5" becomes "0.5" and parses to 0.5. Zero is accepted, but a negative or
                    ' unparsable value leaves LineWeight unchanged. Input with thousands
                    ' separators such as "1.000,5" becomes "1.000.5" and is rejected.
                    If Double.TryParse(_tbWeight.Text.Trim().Replace(",", "."), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, w) AndAlso w >= 0 Then _entity.LineWeight = w
                    If _cboLineType.SelectedItem IsNot Nothing Then _entity.LineType = _cboLineType.SelectedItem.ToString()
                End If
            End If
            MyBase.OnFormClosing(e)
        End Sub
    End Class

    ''' <summary>Dialog per modificare i parametri dei muri (Width, Height).</summary>
    Friend Class WallEditDialog
        Inherits Form

        ''' <summary>
        ''' The wall being edited. Only OnFormClosing writes its Width and ZHeight.
        ''' </summary>
        Private ReadOnly _wall As Entities.WallEntity
        Private _tbWidth As TextBox
        Private _tbHeight As TextBox

        ''' <summary>Costruisce il dialog con i valori correnti del muro pre-inseriti.</summary>
        Public Sub New(wall As Entities.WallEntity)
            _wall = wall
            Me.Text = Localization.Loc.T("WallEditDialog_Title")
            Me.FormBorderStyle = FormBorderStyle.FixedDialog
            Me.StartPosition = FormStartPosition.CenterParent
            Me.MaximizeBox = False : Me.MinimizeBox = False
            Me.BackColor = Color.FromArgb(40, 40, 55)
            Me.ForeColor = Color.White

            Dim y As Integer = 15
            Me.Controls.Add(New Label() With {.Text = Localization.Loc.T("WallEditDialog_Label_Width"), .Location = New Point(12, y), .AutoSize = True, .ForeColor = Color.LightGray})
            y += 20
            ' F0 rounds to a whole number, so a width of 12.6 shows as "13". Pressing OK without
            ' touching the field then stores 13.
            _tbWidth = New TextBox() With {.Location = New Point(12, y), .Width = 250, .Text = wall.Width.ToString("F0"), .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.White, .BorderStyle = BorderStyle.FixedSingle}
            Me.Controls.Add(_tbWidth)
            y += 32

            Me.Controls.Add(New Label() With {.Text = Localization.Loc.T("WallEditDialog_Label_Height"), .Location = New Point(12, y), .AutoSize = True, .ForeColor = Color.LightGray})
            y += 20
            ' The Height field shows and edits ZHeight.
            _tbHeight = New TextBox() With {.Location = New Point(12, y), .Width = 250, .Text = wall.ZHeight.ToString("F0"), .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.White, .BorderStyle = BorderStyle.FixedSingle}
            Me.Controls.Add(_tbHeight)
            ' The OK and Cancel row starts at this y. The client height adds 40 pixels below it.
            y += 32

            Dim btnOK As New Button() With {.Text = Localization.Loc.T("Common_OK"), .Location = New Point(102, y), .Width = 72, .DialogResult = DialogResult.OK, .BackColor = Color.FromArgb(55, 90, 145), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
            Dim btnCancel As New Button() With {.Text = Localization.Loc.T("Common_Cancel"), .Location = New Point(182, y), .Width = 80, .DialogResult = DialogResult.Cancel, .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.LightGray, .FlatStyle = FlatStyle.Flat}
            Me.AcceptButton = btnOK : Me.CancelButton = btnCancel
            Me.Controls.AddRange(New Control() {btnOK, btnCancel})
            Me.ClientSize = New Size(274, y + 40)
        End Sub

        ''' <summary>Applica i nuovi valori al muro se validi (parsing numerico).</summary>
        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            If Me.DialogResult = DialogResult.OK Then
                Dim d As Double
                ' Only strictly positive widths are applied. Zero, negative or unparsable text
                ' keeps the current width.
                If Double.TryParse(_tbWidth.Text.Trim().Replace(",", "."), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) AndAlso d > 0 Then
                    _wall.Width = d
                End If
                ' d is reused, and each field is checked on its own. A bad height does not undo a
                ' valid width already applied.
                If Double.TryParse(_tbHeight.Text.Trim().Replace(",", "."), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) AndAlso d > 0 Then
                    _wall.ZHeight = d
                End If
            End If
            MyBase.OnFormClosing(e)
        End Sub
    End Class

    ''' <summary>Form dinamico con tanti TextBox quanti sono gli ATTRIBUTE del blocco cartiglio selezionato.</summary>
    Friend Class CartiglioAttributesDialog
        Inherits Form

        ''' <summary>
        ''' This list and _fields are parallel: _fields(i) edits _attributeTexts(i). OnFormClosing
        ''' depends on this matching by index.
        ''' </summary>
        Private ReadOnly _attributeTexts As List(Of Entities.TextEntity)
        ''' <summary>
        ''' Filled in the constructor in the same order as the attribute list, one text box per
        ''' entry.
        ''' </summary>
        Private ReadOnly _fields As New List(Of TextBox)

        ''' <summary>Genera una Label+TextBox per ogni ATTRIBUTE, ordinate dall'alto in basso.</summary>
        Public Sub New(blockName As String, attributeTexts As List(Of Entities.TextEntity))
            _attributeTexts = attributeTexts
            Me.Text = Localization.Loc.T("CartiglioAttributesDialog_Title", blockName)
            Me.FormBorderStyle = FormBorderStyle.FixedDialog
            Me.StartPosition = FormStartPosition.CenterParent
            Me.MaximizeBox = False : Me.MinimizeBox = False
            Me.BackColor = Color.FromArgb(40, 40, 55)
            Me.ForeColor = Color.White
            Me.AutoScroll = True

            Dim y As Integer = 10
            ' Rows follow the order of the list as passed in; this loop does no sorting. Each
            ' attribute takes 46 pixels: an 18-pixel label and a 28-pixel text box.
            For Each t In _attributeTexts
                Dim lbl As New Label() With {.Text = t.AttributeTag & ":", .Location = New Point(12, y), .AutoSize = True, .ForeColor = Color.LightGray}
                Me.Controls.Add(lbl)
                y += 18
                ' The field starts with the attribute's current text, so an untouched field writes
                ' the same value back.
                Dim tb As New TextBox() With {.Location = New Point(12, y), .Width = 332, .Text = t.TextContent, .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.White, .BorderStyle = BorderStyle.FixedSingle}
                Me.Controls.Add(tb)
                _fields.Add(tb)
                y += 28
            Next

            Dim btnOK As New Button() With {.Text = Localization.Loc.T("Common_OK"), .Location = New Point(168, y + 4), .Width = 80, .DialogResult = DialogResult.OK, .BackColor = Color.FromArgb(55, 90, 145), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
            Dim btnCancel As New Button() With {.Text = Localization.Loc.T("Common_Cancel"), .Location = New Point(260, y + 4), .Width = 88, .DialogResult = DialogResult.Cancel, .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.LightGray, .FlatStyle = FlatStyle.Flat}
            Me.AcceptButton = btnOK : Me.CancelButton = btnCancel
            Me.Controls.AddRange(New Control() {btnOK, btnCancel})
            ' The height is capped at 650 pixels, and AutoScroll makes the rest reachable by
            ' scrolling. For example, 25 attributes give y = 10 + 25×46 = 1160, and the form is
            ' limited to 650. An empty list gives only the button row, 360 by 50.
            Me.ClientSize = New Size(360, Math.Min(y + 40, 650))
        End Sub

        ''' <summary>In caso di OK scrive i nuovi valori nei TextEntity associati.</summary>
        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            If Me.DialogResult = DialogResult.OK Then
                ' Every field is written back, including unchanged ones, by matching index. An
                ' empty attribute list makes this loop do nothing.
                For i As Integer = 0 To _attributeTexts.Count - 1
                    _attributeTexts(i).TextContent = _fields(i).Text
                Next
            End If
            MyBase.OnFormClosing(e)
        End Sub
    End Class

End Namespace
