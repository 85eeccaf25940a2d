' A modal dialog that lays out one input row per dynamic-block parameter, top to bottom, and on OK
' parses the inputs into Values in parameter order. Field i always belongs to parameter i, and
' both the reset button and the closing check rely on that pairing. Parameters with a value list
' get an editable combo box; the others get a text box. Closing with OK is refused while any field
' fails to parse or is not positive.
Namespace MiniCAD.Drawing

Friend Class DynamicBlockDialog

    Private ReadOnly _state As Entities.DynamicBlockState
    ''' <summary>
    ''' Index-aligned with _state.Parameters.
    ''' </summary>
    Private ReadOnly _fields As New List(Of Control)()

    ''' <summary>
    ''' Filled only when OK passes validation; read it only after ShowDialog returns OK.
    ''' </summary>
    Public ReadOnly Property Values As New List(Of Double)()

    ''' <param name="proposed">
    ''' POR-110: valori pre-compilati nei campi (uno per parametro, NaN = usa il valore corrente).</param>
    ''' <param name="introText">
    ''' POR-110: testo introduttivo opzionale; se omesso resta l'introduzione generica.</param>
    Public Sub New(blockName As String, state As Entities.DynamicBlockState,
                   Optional proposed As List(Of Double) = Nothing, Optional introText As String = Nothing)
        Me._state = state
        Me.Text = Localization.Loc.T("DynamicBlock_Title", blockName)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.BackColor = Color.FromArgb(40, 40, 55)
        Me.ForeColor = Color.White
        Me.AutoScroll = True

        ' Running vertical position; each added control advances it.
        Dim y = 10

        Dim intro As New Label() With {
            .Text = If(introText, Localization.Loc.T("DynamicBlock_Intro", blockName)),
            .Location = New Point(12, y), .AutoSize = True, .MaximumSize = New Size(336, 0),
            .ForeColor = Color.LightGray
        }
        Me.Controls.Add(intro)
        ' The height is measured at the same 336-pixel wrap width, so wrapped intro text does not
        ' overlap the rows below.
        y += intro.GetPreferredSize(New Size(336, 0)).Height + 10

        For i = 0 To state.Parameters.Count - 1
            Dim p = state.Parameters(i)
            Dim initial = p.Value
            ' Example: proposed {NaN, 50} with three parameters keeps the current value for the
            ' first and third and shows 50 for the second.
            If proposed IsNot Nothing AndAlso i < proposed.Count AndAlso Not Double.IsNaN(proposed(i)) Then initial = proposed(i)
            Dim lbl As New Label() With {
                .Text = p.Name & ":   " & Localization.Loc.T("DynamicBlock_Default", FormatValue(p.DefaultValue)),
                .Location = New Point(12, y), .AutoSize = True,
                .ForeColor = Color.LightGray
            }
            Me.Controls.Add(lbl)
            y += 18

            Dim field As Control
            If p.ValueList.Count > 0 Then
                ' DropDown style lets the user type values outside the list, so list entries are
                ' only suggestions.
                Dim combo As New ComboBox() With {
                    .DropDownStyle = ComboBoxStyle.DropDown,
                    .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.White,
                    .FlatStyle = FlatStyle.Flat
                }
                For Each v In p.ValueList
                    combo.Items.Add(FormatValue(v))
                Next
                field = combo
            Else
                field = New TextBox() With {
                    .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.White,
                    .BorderStyle = BorderStyle.FixedSingle
                }
            End If
            field.Location = New Point(12, y)
            field.Width = 336
            ' Shown with at most three decimals, so 1.23456 appears as "1.235" and comes back
            ' rounded if accepted unchanged.
            field.Text = FormatValue(initial)
            Me.Controls.Add(field)
            _fields.Add(field)
            y += 30
        Next

        If state.Unsupported.Count > 0 Then
            Dim unsup As New Label() With {
                .Text = Localization.Loc.T("DynamicBlock_Unsupported") & Environment.NewLine & String.Join(Environment.NewLine, state.Unsupported.Select(Function(u) "  • " & u)),
                .Location = New Point(12, y), .AutoSize = True, .MaximumSize = New Size(336, 0),
                .ForeColor = Color.Goldenrod
            }
            Me.Controls.Add(unsup)
            y += unsup.GetPreferredSize(New Size(336, 0)).Height + 8
        End If

        Dim btnReset As New Button() With {
            .Text = Localization.Loc.T("DynamicBlock_ResetDefaults"), .Location = New Point(12, y + 4), .Width = 140,
            .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.LightGray,
            .FlatStyle = FlatStyle.Flat
        }
        ' Resets to each parameter's default, not to the initial or proposed values.
        AddHandler btnReset.Click, Sub(s, e)
                                       For i = 0 To _fields.Count - 1
                                           _fields(i).Text = FormatValue(_state.Parameters(i).DefaultValue)
                                       Next
                                   End Sub

        Dim btnOk As New Button() With {
            .Text = Localization.Loc.T("Common_OK"), .Location = New Point(168, y + 4), .Width = 80,
            .DialogResult = DialogResult.OK, .BackColor = Color.FromArgb(55, 90, 145),
            .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat
        }
        Dim btnCancel As New Button() With {
            .Text = Localization.Loc.T("Common_Cancel"), .Location = New Point(260, y + 4), .Width = 88,
            .DialogResult = DialogResult.Cancel,
            .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.LightGray,
            .FlatStyle = FlatStyle.Flat
        }
        Me.AcceptButton = btnOk
        Me.CancelButton = btnCancel
        Me.Controls.AddRange({btnReset, btnOk, btnCancel})

        ' Height is capped at 650 pixels; AutoScroll lets taller content scroll.
        Me.ClientSize = New Size(360, Math.Min(y + 40, 650))
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Validation runs only for OK; any other result closes without touching Values.
        If Me.DialogResult = DialogResult.OK Then
            Values.Clear()
            For i = 0 To _fields.Count - 1
                Dim v As Double
                ' Zero and negative values are rejected; the first failing field gets the message
                ' and focus, and the close is cancelled.
                If Not TryParseValue(_fields(i).Text, v) OrElse v <= 0 Then
                    MessageBox.Show(Me, Localization.Loc.T("DynamicBlock_InvalidValue", _state.Parameters(i).Name),
                                    Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    _fields(i).Focus()
                    e.Cancel = True
                    Return
                End If
                Values.Add(v)
            Next
        End If
        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>Formatta il valore con al massimo tre decimali nella cultura corrente.</summary>
    Private Shared Function FormatValue(v As Double) As String
        ' Example: 3 shows "3", and 2.5 shows "2,5" under a comma-decimal culture.
        Return v.ToString("0.###", Globalization.CultureInfo.CurrentCulture)
    End Function

    ''' <summary>Accetta il separatore decimale della cultura corrente; se il testo contiene "."
    ''' con una cultura a virgola decimale, lo interpreta con la cultura invariante.</summary>
    Private Shared Function TryParseValue(text As String, ByRef v As Double) As Boolean
        ' Ordinary spaces are stripped, so "1 000" becomes "1000".
        Dim normalized = ((If(text, "")).Trim()).Replace(" ", "")
        If Double.TryParse(normalized, Globalization.NumberStyles.Float,
                           Globalization.CultureInfo.CurrentCulture, v) Then
            If Not normalized.Contains(".") OrElse Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator <> "," Then
                Return True
            End If
        End If
        ' Fallback with commas turned into dots: under a dot-decimal culture "1,5" fails the first
        ' parse, because Float allows no thousands separators, and then yields 1.5 here.
        Return Double.TryParse(normalized.Replace(",", "."), Globalization.NumberStyles.Float,
                               Globalization.CultureInfo.InvariantCulture, v)
    End Function
End Class

End Namespace
