' Shows a modal dialog for the settings of a new text: its content, height, font, bold and italic,
' color and layer. The constructor builds every control in code, stacking rows with a running
' vertical offset. Height appears in the drawing's display units but is stored in internal
' millimetres, converted on the way in and again on close. TextValue and TextHeight are filled
' only when the dialog closes with OK. The other properties read the controls or the picked color
' directly, so the caller should read them after ShowDialog returns.
Imports System.Drawing
Imports System.Windows.Forms
Imports MiniCAD.Drawing
Imports MiniCAD.Localization

Namespace MiniCAD.Commands
Friend Class TextInputDialog

    ''' <summary>
    ''' Kept so OnFormClosing converts the height back with the same units that were used to display
    ''' it.
    ''' </summary>
    Private _units As DrawingUnits
    ''' <summary>
    ''' Holds the chosen color; it changes only when the color picker is confirmed.
    ''' </summary>
    Private _color As Color

    Public Property TextValue As String = ""
    ''' <summary>
    ''' Internal millimetres; keeps this default unless the dialog is closed with OK.
    ''' </summary>
    Public Property TextHeight As Double = 300.0
    Public ReadOnly Property FontName As String
        Get
            ' The font combo is editable, so this returns whatever name was typed, falling back to
            ' Arial only when the text is empty.
            Return If(Not String.IsNullOrEmpty(_cmbFont.Text), _cmbFont.Text, "Arial")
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
    Public ReadOnly Property TextColor As Color
        Get
            Return _color
        End Get
    End Property
    Public ReadOnly Property SelectedLayer As String
        Get
            ' Returns "0" when no layer is selected.
            Return If(_cmbLayer.SelectedItem Is Nothing, "0", _cmbLayer.SelectedItem.ToString())
        End Get
    End Property

    Public Sub New(defaultHeight As Double, units As DrawingUnits, defaultFont As String, defaultBold As Boolean, defaultItalic As Boolean, defaultColor As Color, layers As Dictionary(Of String, LayerInfo), currentLayer As String)
        _units = units
        _color = defaultColor
        Text = Loc.T("TextInputDialog_Title")
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(340, 302)
        MaximizeBox = False : MinimizeBox = False
        BackColor = Color.FromArgb(40, 40, 55) : ForeColor = Color.White

        Dim unitSym As String = UnitsSystem.UnitSymbol(units)
        Dim displayHeight As Double = UnitsSystem.FromInternalMm(defaultHeight, units)
        ' Running top coordinate of the next row; most rows add 34 pixels, the color row 36 and
        ' the layer row 40.
        Dim y As Integer = 14

        MkLabel(Loc.T("TextInputDialog_Label_Text"), 12, y)
        _txtText = New TextBox With {.Location = New Point(110, y), .Width = 210, .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.White, .BorderStyle = BorderStyle.FixedSingle}
        Controls.Add(_txtText) : y += 34

        MkLabel(Loc.T("TextInputDialog_Label_Height", unitSym), 12, y)
        ' Limits and step are converted from 0.1, 10000 and 10 mm into display units. Value is
        ' assigned after Minimum and Maximum, so the converted default height must fall inside
        ' that range, because NumericUpDown rejects out-of-range values.
        _numHeight = New NumericUpDown With {
            .Location = New Point(110, y), .Width = 100,
            .Minimum = CDec(UnitsSystem.FromInternalMm(0.1, units)),
            .Maximum = CDec(UnitsSystem.FromInternalMm(10000, units)),
            .DecimalPlaces = 3, .Value = CDec(displayHeight),
            .Increment = CDec(UnitsSystem.FromInternalMm(10, units)),
            .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.White
        }
        Controls.Add(_numHeight) : y += 34

        MkLabel(Loc.T("TextInputDialog_Label_Font"), 12, y)
        _cmbFont = New ComboBox With {.Location = New Point(110, y), .Width = 210, .DropDownStyle = ComboBoxStyle.DropDown, .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        For Each ff In FontFamily.Families : _cmbFont.Items.Add(ff.Name) : Next
        _cmbFont.Text = If(String.IsNullOrEmpty(defaultFont), "Arial", defaultFont)
        Controls.Add(_cmbFont) : y += 34

        _chkBold = New CheckBox With {.Text = Loc.T("TextInputDialog_Check_Bold"), .Location = New Point(110, y), .AutoSize = True, .Checked = defaultBold, .ForeColor = Color.White}
        _chkItalic = New CheckBox With {.Text = Loc.T("TextInputDialog_Check_Italic"), .Location = New Point(220, y), .AutoSize = True, .Checked = defaultItalic, .ForeColor = Color.White}
        Controls.AddRange({_chkBold, _chkItalic}) : y += 34

        MkLabel(Loc.T("TextInputDialog_Label_Color"), 12, y)
        _btnColor = New Button With {.Location = New Point(110, y), .Width = 60, .Height = 26, .BackColor = _color, .FlatStyle = FlatStyle.Flat, .Text = ""}
        AddHandler _btnColor.Click, AddressOf OnPickColor
        Controls.Add(_btnColor) : y += 36

        MkLabel(Loc.T("TextInputDialog_Label_Layer"), 12, y)
        _cmbLayer = New ComboBox With {.Location = New Point(110, y), .Width = 210, .DropDownStyle = ComboBoxStyle.DropDownList, .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        For Each l As LayerInfo In layers.Values : _cmbLayer.Items.Add(l.Name) : Next
        ' Guarantees at least one item so the selection below cannot be left empty.
        If _cmbLayer.Items.Count = 0 Then _cmbLayer.Items.Add(currentLayer)
        _cmbLayer.SelectedItem = currentLayer
        ' If the current layer is not among the listed names, the first layer is selected instead.
        If _cmbLayer.SelectedIndex < 0 Then _cmbLayer.SelectedIndex = 0
        Controls.Add(_cmbLayer) : y += 40

        Dim btnOK As New Button With {.Text = Loc.T("Common_OK"), .Location = New Point(90, y), .Width = 100, .Height = 30, .DialogResult = DialogResult.OK, .BackColor = Color.FromArgb(55, 90, 145), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        Dim btnCancel As New Button With {.Text = Loc.T("Common_Cancel"), .Location = New Point(200, y), .Width = 100, .Height = 30, .DialogResult = DialogResult.Cancel, .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.LightGray, .FlatStyle = FlatStyle.Flat}
        ' Both buttons carry a DialogResult, so Enter and Esc close the form with OK or Cancel.
        AcceptButton = btnOK : CancelButton = btnCancel
        Controls.AddRange({btnOK, btnCancel})
        ' Resizes the client area to fit the final row, replacing the provisional 302-pixel
        ' height.
        ClientSize = New Size(340, y + 46)
    End Sub

    Private Sub MkLabel(text As String, x As Integer, y As Integer)
        ' The label is shifted down 3 pixels so its text lines up with the taller input control
        ' beside it.
        Controls.Add(New Label With {.Text = text, .Location = New Point(x, y + 3), .AutoSize = True, .ForeColor = Color.LightGray})
    End Sub

    Private Sub OnPickColor(sender As Object, e As EventArgs)
        Using dlg As New ColorDialog
            ' The picker opens on the current color with the custom-color panel expanded.
            dlg.Color = _color : dlg.FullOpen = True
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                _color = dlg.Color : _btnColor.BackColor = _color
            End If
        End Using
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' On Cancel both values keep what they held before, so the caller sees the defaults.
        If DialogResult = DialogResult.OK Then
            TextValue = _txtText.Text
            TextHeight = UnitsSystem.ToInternalMm(CDbl(_numHeight.Value), _units)
        End If
        MyBase.OnFormClosing(e)
    End Sub

End Class
End Namespace
