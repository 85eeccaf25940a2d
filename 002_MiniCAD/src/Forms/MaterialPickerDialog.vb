' Lets the user pick a material colour from a list of presets or from a custom colour, and returns
' the choice through three properties once the dialog closes with OK. The constructor fills the
' list from MaterialPresets.All and selects the preset whose ARGB matches the incoming colour. If
' none matches, the incoming colour is kept as the custom colour. A preset selection and a custom
' colour exclude each other: choosing a preset clears `_customColor`, and choosing a custom colour
' clears the list selection. OnFormClosing turns whichever is active into the result, or keeps the
' dialog open when neither is set.
Imports System.Drawing
Imports System.Windows.Forms
Imports MiniCAD.Drawing
Imports MiniCAD.Localization

Namespace MiniCAD.Forms
    ''' <summary>
    '''   Palette of ready-made material colors. The selection is returned through
    '''   the <see cref="SelectedColor"/>, <see cref="SelectedSpecular"/> and
    '''   <see cref="SelectedShininess"/> properties if the user confirms with OK.
    '''   Offers both a list of presets and an option for a custom color via the
    '''   standard ColorDialog.
    ''' </summary>
    Friend Class MaterialPickerDialog
        Inherits Form

        Private _list As ListBox
        Private _swatch As Panel
        ''' <summary>
        ''' Color.Empty means "no custom colour". It holds a real colour only while no preset is
        ''' selected.
        ''' </summary>
        Private _customColor As Color = Color.Empty

        Public Sub New(currentColor As Color, currentSpecular As Double, currentShininess As Double)
            Text = Loc.T("MaterialPickerDialog_Title")
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterParent
            MaximizeBox = False
            MinimizeBox = False
            ClientSize = New Size(300, 330)
            BackColor = Color.FromArgb(40, 40, 55)
            ForeColor = Color.White

            _list = New ListBox() With {
                .Location = New Point(12, 12),
                .Size = New Size(276, 220),
                .BackColor = Color.FromArgb(55, 55, 72),
                .ForeColor = Color.White,
                .BorderStyle = BorderStyle.FixedSingle
            }
            ' Each list item is the preset object itself, so a list index equals an index into
            ' MaterialPresets.All. OnPresetSelected and OnFormClosing rely on that match.
            For Each p In MaterialPresets.All
                _list.Items.Add(p)
            Next
            AddHandler _list.SelectedIndexChanged, AddressOf OnPresetSelected
            Controls.Add(_list)

            Dim lblSwatch = New Label() With {
                .Text = Loc.T("MaterialPickerDialog_Lbl_Anteprima"),
                .Location = New Point(12, 242),
                .AutoSize = True,
                .ForeColor = Color.LightGray
            }
            Controls.Add(lblSwatch)

            _swatch = New Panel() With {
                .Location = New Point(90, 238),
                .Size = New Size(40, 24),
                .BorderStyle = BorderStyle.FixedSingle
            }
            Controls.Add(_swatch)

            Dim btnCustom = New Button() With {
                .Text = Loc.T("MaterialPickerDialog_Btn_CustomColor"),
                .Location = New Point(140, 236),
                .Width = 148,
                .Height = 26,
                .FlatStyle = FlatStyle.Flat,
                .BackColor = Color.FromArgb(55, 55, 70),
                .ForeColor = Color.LightGray
            }
            AddHandler btnCustom.Click, AddressOf OnCustomColor
            Controls.Add(btnCustom)

            Dim btnOk = New Button() With {
                .Text = Loc.T("Common_OK"),
                .Location = New Point(112, 288),
                .Width = 85,
                .Height = 28,
                .DialogResult = DialogResult.OK,
                .BackColor = Color.FromArgb(45, 120, 70),
                .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat
            }
            Dim btnCancel = New Button() With {
                .Text = Loc.T("Common_Cancel"),
                .Location = New Point(204, 288),
                .Width = 85,
                .Height = 28,
                .DialogResult = DialogResult.Cancel,
                .BackColor = Color.FromArgb(55, 55, 70),
                .ForeColor = Color.LightGray,
                .FlatStyle = FlatStyle.Flat
            }
            AcceptButton = btnOk
            CancelButton = btnCancel
            Controls.AddRange(New Control() {btnOk, btnCancel})

            ' Initial selection: try to map the current color to an existing preset
            Dim idx = -1
            ' The comparison uses ToArgb because Color equality also compares name and
            ' known-colour state. For example, Color.Red and Color.FromArgb(255, 0, 0) are unequal
            ' with = but have the same ARGB. The first matching preset wins.
            If currentColor <> Color.Empty Then
                For i = 0 To MaterialPresets.All.Length - 1
                    If MaterialPresets.All(i).Col.ToArgb() = currentColor.ToArgb() Then
                        idx = i : Exit For
                    End If
                Next
            End If
            If idx >= 0 Then
                ' The handler is already attached, so this raises OnPresetSelected, which paints
                ' the swatch.
                _list.SelectedIndex = idx
            ElseIf currentColor <> Color.Empty Then
                ' Custom color not present in the list: show it as "custom"
                _customColor = currentColor
                ' Only the colour is carried over here; on OK the custom path yields specular 0
                ' and shininess 24.
                _swatch.BackColor = currentColor
            Else
                ' With no starting colour, nothing is selected, and OK will not close the dialog
                ' until something is chosen.
                _swatch.BackColor = Color.White
            End If
        End Sub

        Private Sub OnPresetSelected(sender As Object, e As EventArgs)
            ' This guard matters because OnCustomColor sets SelectedIndex to -1, which also fires
            ' this handler. Without the guard, the new custom colour would be wiped.
            If _list.SelectedIndex >= 0 Then
                _customColor = Color.Empty
                _swatch.BackColor = MaterialPresets.All(_list.SelectedIndex).Col
            End If
        End Sub

        Private Sub OnCustomColor(sender As Object, e As EventArgs)
            Using dlg = New ColorDialog() With {.FullOpen = True}
                ' Reopening the picker starts from the last custom colour.
                If _customColor <> Color.Empty Then dlg.Color = _customColor
                If dlg.ShowDialog(Me) = DialogResult.OK Then
                    _customColor = dlg.Color
                    ' The custom colour is stored before the list is deselected. The deselect
                    ' fires OnPresetSelected with index -1, which changes nothing, so the custom
                    ' colour survives.
                    _list.SelectedIndex = -1
                    _swatch.BackColor = _customColor
                End If
            End Using
        End Sub

        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            ' Only an OK close fills the properties. Cancel or the window's close box leaves them
            ' at their defaults.
            If DialogResult = DialogResult.OK Then
                If _list.SelectedIndex >= 0 Then
                    Dim p = MaterialPresets.All(_list.SelectedIndex)
                    SelectedColor = p.Col
                    SelectedSpecular = p.Specular
                    SelectedShininess = p.Shininess
                ElseIf _customColor <> Color.Empty Then
                    SelectedColor = _customColor
                    SelectedSpecular = 0.0
                    SelectedShininess = 24.0
                Else
                    ' Cancelling the close keeps the dialog open when OK is pressed with no preset
                    ' and no custom colour.
                    e.Cancel = True
                End If
            End If
            MyBase.OnFormClosing(e)
        End Sub

        ''' <summary>
        ''' These hold values only after an OK close; otherwise they keep Color.Empty and 0.
        ''' </summary>
        Public Property SelectedColor As Color
        Public Property SelectedSpecular As Double
        Public Property SelectedShininess As Double
    End Class
End Namespace
