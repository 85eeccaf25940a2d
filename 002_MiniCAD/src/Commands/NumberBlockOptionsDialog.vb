' Builds the number-label options form in code, stacking rows top to bottom with a running y
' offset (mostly 34 pixels per row). The client area is sized to fit after the last row. The
' read-only properties read the controls' current values directly, so the caller must read them
' after ShowDialog returns and before the dialog is disposed. Every input change re-runs
' UpdatePreview, which formats the label exactly like NumberBlockCommand.LabelFor. The colour is
' kept in _color rather than in a control and changes only through the colour picker.
Imports MiniCAD.Localization
Imports System.Drawing
Imports System.Windows.Forms

Namespace MiniCAD.Commands

    ''' <summary> Modal options dialog shown when NumberBlockCommand activates. </summary>
    Partial Friend Class NumberBlockOptionsDialog

        ''' <summary>
        ''' Starts as initialColor, changes only when the colour picker returns OK, and is what
        ''' LabelColor returns.
        ''' </summary>
        Private _color As Color

        Public ReadOnly Property Prefix As String
            Get
                Return _txtPrefix.Text
            End Get
        End Property

        Public ReadOnly Property Suffix As String
            Get
                Return _txtSuffix.Text
            End Get
        End Property

        Public ReadOnly Property LabelColor As Color
            Get
                Return _color
            End Get
        End Property

        Public ReadOnly Property SelectedFontName As String
            Get
                Return _cmbFont.Text
            End Get
        End Property

        Public ReadOnly Property IsBold As Boolean
            Get
                Return _chkBold.Checked
            End Get
        End Property

        Public ReadOnly Property IsItalic As Boolean
            Get
                Return _chkItalic.Checked
            End Get
        End Property

        ''' <summary>
        ''' NumericUpDown values are Decimal; the control limits keep this between 1 and 9999.
        ''' </summary>
        Public ReadOnly Property TextHeight As Double
            Get
                Return Convert.ToDouble(_nudHeight.Value)
            End Get
        End Property

        ''' <summary>
        ''' Kept between 1 and 99999 by the control's limits.
        ''' </summary>
        Public ReadOnly Property NextNumber As Integer
            Get
                Return Convert.ToInt32(_nudNextNum.Value)
            End Get
        End Property

        ''' <summary>
        ''' Maps list index 0..4 to pad width 1..5 (items "0" to "00000"); Math.Max turns a
        ''' SelectedIndex of -1 into width 1.
        ''' </summary>
        Public ReadOnly Property PadWidth As Integer
            Get
                Return Math.Max(1, _cmbPadWidth.SelectedIndex + 1)
            End Get
        End Property

        Public Sub New(initialNextNumber As Integer,
                       initialPrefix As String,
                       initialSuffix As String,
                       initialColor As Color,
                       initialFont As String,
                       initialBold As Boolean,
                       initialItalic As Boolean,
                       initialHeight As Double,
                       initialPadWidth As Integer)
            ' Assigned before the layout code because the colour button and preview label take
            ' their colours from _color when they are created.
            _color = initialColor

            Text = Loc.T("NumberBlockOptionsDialog_Title")
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterParent
            ' A provisional size only; it is recomputed after the last row has been laid out.
            ClientSize = New Size(400, 364)
            MaximizeBox = False
            MinimizeBox = False
            BackColor = Color.FromArgb(40, 40, 55)
            ForeColor = Color.White

            Dim y = 14
            MkLabel(Loc.T("NumberBlockOptionsDialog_Label_Prefix"), 12, y)
            _txtPrefix = MkTextBox(110, y, 270, initialPrefix) : y += 34

            MkLabel(Loc.T("NumberBlockOptionsDialog_Label_Suffix"), 12, y)
            _txtSuffix = MkTextBox(110, y, 270, initialSuffix) : y += 34

            MkLabel(Loc.T("NumberBlockOptionsDialog_Label_NextNumber"), 12, y)
            ' NumericUpDown throws when Value is set outside Minimum..Maximum, so
            ' initialNextNumber has to lie in 1..99999.
            _nudNextNum = New NumericUpDown() With {
                .Location = New Point(110, y), .Width = 100,
                .Minimum = 1, .Maximum = 99999,
                .Value = initialNextNumber,
                .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.White
            }
            Controls.Add(_nudNextNum) : y += 34

            MkLabel(Loc.T("NumberBlockOptionsDialog_Label_NumberFormat"), 12, y)
            _cmbPadWidth = New ComboBox() With {
                .Location = New Point(110, y), .Width = 100,
                .DropDownStyle = ComboBoxStyle.DropDownList,
                .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat
            }
            _cmbPadWidth.Items.AddRange(New Object() {"0", "00", "000", "0000", "00000"})
            ' Clamps the saved width into 1..5 before turning it into an index, so a stored 9
            ' selects "00000" and a stored 0 selects "0".
            _cmbPadWidth.SelectedIndex = Math.Max(0, Math.Min(4, initialPadWidth - 1))
            Controls.Add(_cmbPadWidth) : y += 34

            MkLabel(Loc.T("NumberBlockOptionsDialog_Label_Font"), 12, y)
            ' DropDown style lets the user type a name that is not in the list; UpdatePreview
            ' swallows any exception from building that font.
            _cmbFont = New ComboBox() With {
                .Location = New Point(110, y), .Width = 200,
                .DropDownStyle = ComboBoxStyle.DropDown,
                .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat
            }
            For Each ff In FontFamily.Families
                _cmbFont.Items.Add(ff.Name)
            Next
            ' An empty name falls back to Arial, the same fallback NumberBlockCommand uses when
            ' drawing.
            _cmbFont.Text = If(String.IsNullOrEmpty(initialFont), "Arial", initialFont)
            Controls.Add(_cmbFont) : y += 34

            MkLabel(Loc.T("NumberBlockOptionsDialog_Label_HeightMm"), 12, y)
            ' Math.Max lifts a stored height of 0 or less up to the control's minimum of 1.
            _nudHeight = New NumericUpDown() With {
                .Location = New Point(110, y), .Width = 90,
                .Minimum = 1, .Maximum = 9999,
                .Value = CDec(Math.Max(1, initialHeight)),
                .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.White
            }
            Controls.Add(_nudHeight)

            ' Bold and italic share the height row, placed to the right of the height box.
            _chkBold = New CheckBox() With {.Text = Loc.T("NumberBlockOptionsDialog_Check_Bold"), .Location = New Point(212, y),
                                            .AutoSize = True, .Checked = initialBold,
                                            .ForeColor = Color.White}
            _chkItalic = New CheckBox() With {.Text = Loc.T("NumberBlockOptionsDialog_Check_Italic"), .Location = New Point(310, y),
                                              .AutoSize = True, .Checked = initialItalic,
                                              .ForeColor = Color.White}
            Controls.AddRange(New Control() {_chkBold, _chkItalic}) : y += 34

            MkLabel(Loc.T("NumberBlockOptionsDialog_Label_TextColor"), 12, y)
            _btnColor = New Button() With {
                .Location = New Point(110, y), .Width = 60, .Height = 26,
                .BackColor = _color, .FlatStyle = FlatStyle.Flat, .Text = ""
            }
            AddHandler _btnColor.Click, AddressOf OnPickColor
            Controls.Add(_btnColor) : y += 40

            MkLabel(Loc.T("NumberBlockOptionsDialog_Label_Preview"), 12, y)
            _lblPreview = New Label() With {
                .Location = New Point(110, y - 2), .Width = 270, .Height = 28,
                .ForeColor = _color, .AutoSize = False
            }
            Controls.Add(_lblPreview) : y += 38

            Dim okBtn = New Button() With {
                .Text = Loc.T("NumberBlockOptionsDialog_Button_Start"), .Location = New Point(80, y), .Width = 160, .Height = 30,
                .DialogResult = DialogResult.OK,
                .BackColor = Color.FromArgb(55, 90, 145),
                .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat
            }
            Dim canBtn = New Button() With {
                .Text = Loc.T("Common_Cancel"), .Location = New Point(254, y), .Width = 100, .Height = 30,
                .DialogResult = DialogResult.Cancel,
                .BackColor = Color.FromArgb(55, 55, 70),
                .ForeColor = Color.LightGray, .FlatStyle = FlatStyle.Flat
            }
            ' Both buttons carry a DialogResult, so clicking either closes the modal form; these
            ' assignments map Enter and Escape to them.
            AcceptButton = okBtn : CancelButton = canBtn
            Controls.AddRange(New Control() {okBtn, canBtn})
            ' The final height is the buttons' row y plus 46 pixels, enough for the 30-pixel
            ' buttons and a bottom margin.
            ClientSize = New Size(400, y + 46)

            ' Runs once before the handlers are attached, so the preview already shows the initial
            ' values.
            UpdatePreview()

            ' The colour is not in this list because OnPickColor updates the preview colour
            ' itself.
            AddHandler _txtPrefix.TextChanged, Sub(s, e) UpdatePreview()
            AddHandler _txtSuffix.TextChanged, Sub(s, e) UpdatePreview()
            AddHandler _nudNextNum.ValueChanged, Sub(s, e) UpdatePreview()
            AddHandler _cmbPadWidth.SelectedIndexChanged, Sub(s, e) UpdatePreview()
            AddHandler _cmbFont.TextChanged, Sub(s, e) UpdatePreview()
            AddHandler _nudHeight.ValueChanged, Sub(s, e) UpdatePreview()
            AddHandler _chkBold.CheckedChanged, Sub(s, e) UpdatePreview()
            AddHandler _chkItalic.CheckedChanged, Sub(s, e) UpdatePreview()
        End Sub

        ''' <summary>
        ''' Shifted 3 pixels down so the caption lines up with the input control on the same row.
        ''' </summary>
        Private Sub MkLabel(text As String, x As Integer, y As Integer)
            Controls.Add(New Label() With {.Text = text, .Location = New Point(x, y + 3),
                                           .AutoSize = True, .ForeColor = Color.LightGray})
        End Sub

        Private Function MkTextBox(x As Integer, y As Integer, w As Integer, txt As String) As TextBox
            Dim tb = New TextBox() With {.Location = New Point(x, y), .Width = w, .Text = txt,
                                 .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.White,
                                 .BorderStyle = BorderStyle.FixedSingle}
            Controls.Add(tb)
            Return tb
        End Function

        ''' <summary>
        ''' Cancelling the colour dialog leaves _color, the swatch and the preview unchanged.
        ''' </summary>
        Private Sub OnPickColor(sender As Object, e As EventArgs)
            Using cd As New ColorDialog() With {.Color = _color, .FullOpen = True}
                If cd.ShowDialog(Me) = DialogResult.OK Then
                    _color = cd.Color
                    _btnColor.BackColor = _color
                    _lblPreview.ForeColor = _color
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Uses the same format as the command: prefix, then the number zero-padded to padW, then
        ''' suffix. For example "N", 5 and "000" give "N005". The preview always uses a 13-pixel
        ''' font, so only the family and style are shown, not the height setting.
        ''' </summary>
        Private Sub UpdatePreview()
            Dim padW = Math.Max(1, _cmbPadWidth.SelectedIndex + 1)
            Dim txt = _txtPrefix.Text & Convert.ToInt32(_nudNextNum.Value).ToString().PadLeft(padW, "0"c) & _txtSuffix.Text
            Dim style = If(_chkBold.Checked, FontStyle.Bold, FontStyle.Regular) Or
                        If(_chkItalic.Checked, FontStyle.Italic, CType(0, FontStyle))
            Try
                ' The new font is built first and the old one is disposed only after the label has
                ' switched to the new one. If building throws, the catch keeps the previous font,
                ' and the text and colour below still update.
                Dim newFont = New Font(If(String.IsNullOrEmpty(_cmbFont.Text), "Arial", _cmbFont.Text), 13.0F, style, GraphicsUnit.Pixel)
                Dim oldFont = _previewFont
                _previewFont = newFont
                _lblPreview.Font = _previewFont
                oldFont?.Dispose()
            Catch : End Try
            _lblPreview.Text = txt
            _lblPreview.ForeColor = _color
        End Sub

        ''' <summary>
        ''' Owned by the dialog and replaced on each preview update; the previous instance is
        ''' disposed at the moment it is replaced.
        ''' </summary>
        Private _previewFont As Font = Nothing

    End Class

End Namespace
