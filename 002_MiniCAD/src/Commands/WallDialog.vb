' Two modal dialogs collect wall settings: the Z insertion height, and the reference line a
' single-line wall is resolved against. Each constructor builds its controls in code from the
' starting value it is given. Each dialog reads the chosen value back only in OnFormClosing, and
' only when DialogResult is OK. Callers read ZHeight or SelectedReference after ShowDialog
' returns. The height dialog shows and edits the value in the active drawing unit but stores
' millimetres, converting through UnitsSystem in both directions.
Imports System.Drawing
Imports System.Windows.Forms
Imports MiniCAD.Drawing
Imports MiniCAD.Localization

Namespace MiniCAD.Commands

    ''' <summary>
    ''' Slim focused dialog that lets the user pick the Z insertion height of the
    ''' wall, expressed in the active unit system. The user-friendly value is
    ''' converted to internal millimetres before being exposed through ZHeight.
    ''' </summary>
    Friend Class WallZHeightDialog
        Inherits Form

        ''' <summary>
        ''' Holds millimetres, not display units. It starts at 0.0 and is set only on OK, so after
        ''' Cancel it reads 0.0 rather than the defaultZ passed to the constructor.
        ''' </summary>
        Public Property ZHeight As Double = 0.0

        Private _nud As NumericUpDown
        ''' <summary>
        ''' Kept so OnFormClosing converts back with the same unit that was used to fill the box.
        ''' </summary>
        Private _units As DrawingUnits

        Public Sub New(defaultZ As Double, units As DrawingUnits, Optional owner As Form = Nothing)
            _units = units

            Me.Text = Loc.T("WallZHeightDialog_Title")
            Me.FormBorderStyle = FormBorderStyle.FixedDialog
            ' Without an owner, CenterParent has no parent to centre on, so the dialog is centred
            ' on the screen instead.
            Me.StartPosition = If(owner IsNot Nothing, FormStartPosition.CenterParent, FormStartPosition.CenterScreen)
            Me.ClientSize = New Size(300, 120)
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            Me.BackColor = Color.FromArgb(40, 40, 55)
            Me.ForeColor = Color.White

            Dim sym As String = UnitsSystem.UnitSymbol(units)
            ' defaultZ arrives in millimetres and is converted so the box shows a number in the
            ' unit named by sym.
            Dim defaultDisplay As Double = UnitsSystem.FromInternalMm(defaultZ, units)

            Dim lbl As New Label()
            lbl.Text = Loc.T("WallZHeightDialog_Label_ZHeight", sym)
            lbl.Location = New Point(12, 14)
            lbl.AutoSize = True
            lbl.ForeColor = Color.LightGray

            _nud = New NumericUpDown()
            _nud.Location = New Point(12, 40)
            _nud.Width = 130
            ' These bounds are in display units. They are set before Value because NumericUpDown
            ' throws when Value falls outside Minimum..Maximum.
            _nud.Minimum = -1000000
            _nud.Maximum = 1000000
            _nud.DecimalPlaces = 3
            _nud.Value = CDec(defaultDisplay)
            ' One arrow click steps by the display-unit equivalent of 10 mm, whichever unit is
            ' active.
            _nud.Increment = CDec(UnitsSystem.FromInternalMm(10.0, units))
            _nud.BackColor = Color.FromArgb(55, 55, 70)
            _nud.ForeColor = Color.White

            Dim unitLbl As New Label()
            unitLbl.Text = sym
            unitLbl.Location = New Point(148, 43)
            unitLbl.AutoSize = True
            unitLbl.ForeColor = Color.LightGray

            Dim btnOk As New Button()
            btnOk.Text = Loc.T("Common_OK")
            btnOk.Location = New Point(112, 82)
            btnOk.Width = 80
            ' A button's DialogResult closes the modal form and sets the form's DialogResult,
            ' which OnFormClosing then tests.
            btnOk.DialogResult = DialogResult.OK
            btnOk.BackColor = Color.FromArgb(55, 90, 145)
            btnOk.ForeColor = Color.White
            btnOk.FlatStyle = FlatStyle.Flat

            Dim btnCancel As New Button()
            btnCancel.Text = Loc.T("Common_Cancel")
            btnCancel.Location = New Point(202, 82)
            btnCancel.Width = 88
            btnCancel.DialogResult = DialogResult.Cancel
            btnCancel.BackColor = Color.FromArgb(55, 55, 70)
            btnCancel.ForeColor = Color.LightGray
            btnCancel.FlatStyle = FlatStyle.Flat

            ' Enter triggers the OK button and Esc triggers the Cancel button.
            Me.AcceptButton = btnOk
            Me.CancelButton = btnCancel
            Me.Controls.AddRange(New Control() {lbl, _nud, unitLbl, btnOk, btnCancel})
        End Sub

        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            If DialogResult = DialogResult.OK Then
                ' NumericUpDown.Value is Decimal, so it is widened to Double and then converted
                ' from the display unit back to millimetres.
                ZHeight = UnitsSystem.ToInternalMm(CDbl(_nud.Value), _units)
            End If
            ' The base call raises the FormClosing event for any attached handlers.
            MyBase.OnFormClosing(e)
        End Sub
    End Class


    ''' <summary>
    ''' Small dialog that asks the user how a single-line wall should be
    ''' resolved (centerline / interior / exterior).
    ''' </summary>
    Friend Class WallReferenceDialog
        Inherits Form

        ''' <summary>
        ''' Seeded with the caller's value in the constructor, so Cancel hands back that value
        ''' unchanged.
        ''' </summary>
        Public Property SelectedReference As WallReferenceLine

        Private _rbCenter As RadioButton
        Private _rbInterior As RadioButton
        Private _rbExterior As RadioButton

        Public Sub New(current As WallReferenceLine)
            SelectedReference = current

            Me.Text = Loc.T("WallReferenceDialog_Title")
            Me.FormBorderStyle = FormBorderStyle.FixedDialog
            Me.StartPosition = FormStartPosition.CenterParent
            Me.ClientSize = New Size(340, 230)
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            Me.BackColor = Color.FromArgb(40, 40, 55)
            Me.ForeColor = Color.White

            Dim lblIntro As New Label()
            lblIntro.Text = Loc.T("WallReferenceDialog_Label_Intro")
            lblIntro.Location = New Point(12, 12)
            lblIntro.AutoSize = True
            lblIntro.ForeColor = Color.White

            _rbCenter = New RadioButton()
            _rbCenter.Text = Loc.T("WallReferenceDialog_Radio_Centerline")
            _rbCenter.Location = New Point(12, 40)
            _rbCenter.AutoSize = True
            _rbCenter.ForeColor = Color.White
            ' The three radio buttons share the form as their container, so checking one unchecks
            ' the others. If current matches none of the three, no button starts checked.
            _rbCenter.Checked = (current = WallReferenceLine.Centerline)

            _rbInterior = New RadioButton()
            _rbInterior.Text = Loc.T("WallReferenceDialog_Radio_Interior")
            _rbInterior.Location = New Point(12, 68)
            _rbInterior.AutoSize = True
            _rbInterior.ForeColor = Color.White
            _rbInterior.Checked = (current = WallReferenceLine.Interior)

            _rbExterior = New RadioButton()
            _rbExterior.Text = Loc.T("WallReferenceDialog_Radio_Exterior")
            _rbExterior.Location = New Point(12, 96)
            _rbExterior.AutoSize = True
            _rbExterior.ForeColor = Color.White
            _rbExterior.Checked = (current = WallReferenceLine.Exterior)

            Dim lblHint As New Label()
            lblHint.Text = Loc.T("WallReferenceDialog_Label_Hint")
            lblHint.Location = New Point(12, 128)
            ' A fixed size, rather than AutoSize, lets the hint text wrap inside a 312 by 64 box.
            lblHint.Size = New Size(312, 64)
            lblHint.ForeColor = Color.LightGray
            lblHint.Font = New Font("Segoe UI", 8.0F)

            Dim btnOk As New Button()
            btnOk.Text = Loc.T("Common_OK")
            btnOk.Location = New Point(160, 196)
            btnOk.Width = 80
            btnOk.DialogResult = DialogResult.OK
            btnOk.BackColor = Color.FromArgb(55, 90, 145)
            btnOk.ForeColor = Color.White
            btnOk.FlatStyle = FlatStyle.Flat

            Dim btnCancel As New Button()
            btnCancel.Text = Loc.T("Common_Cancel")
            btnCancel.Location = New Point(248, 196)
            btnCancel.Width = 80
            btnCancel.DialogResult = DialogResult.Cancel
            btnCancel.BackColor = Color.FromArgb(55, 55, 70)
            btnCancel.ForeColor = Color.LightGray
            btnCancel.FlatStyle = FlatStyle.Flat

            Me.AcceptButton = btnOk
            Me.CancelButton = btnCancel
            Me.Controls.AddRange(New Control() {
                lblIntro, _rbCenter, _rbInterior, _rbExterior, lblHint, btnOk, btnCancel})
        End Sub

        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            If DialogResult = DialogResult.OK Then
                ' Only Interior and Exterior are tested explicitly. Any other state, including no
                ' button checked, resolves to Centerline.
                If _rbInterior.Checked Then
                    SelectedReference = WallReferenceLine.Interior
                ElseIf _rbExterior.Checked Then
                    SelectedReference = WallReferenceLine.Exterior
                Else
                    SelectedReference = WallReferenceLine.Centerline
                End If
            End If
            ' The base call raises FormClosing after the selection has already been stored.
            MyBase.OnFormClosing(e)
        End Sub
    End Class


End Namespace
