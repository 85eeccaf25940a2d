' Presents a form where the user edits a door's height and width, with the wall thickness shown
' read-only above them. The constructor converts each incoming millimetre value into the chosen
' DrawingUnits for display, stacks labels, two spin boxes and OK/Cancel buttons from top to
' bottom, and keeps the units for the return trip. When the form closes with OK, OnFormClosing
' converts the spin box values back to millimetres and stores them in DoorHeight and DoorWidth.
' Otherwise those properties keep the values passed in, so callers read them after checking the
' dialog result.
Imports System.Windows.Forms
Imports System.Drawing
Imports MiniCAD.Drawing
Imports MiniCAD.Localization

Namespace MiniCAD.Commands
    ''' <summary>
    ''' Compact parameter dialog for door placement.
    ''' All values in mm internally; displayed / input in <see cref="DrawingUnits"/>.
    ''' </summary>
    Friend Class DoorParamsDialog
        Inherits Form

        Private ReadOnly _nudH As NumericUpDown
        Private ReadOnly _nudW As NumericUpDown
        Private ReadOnly _units As DrawingUnits

        ''' <summary>
        ''' Both properties hold millimetres before and after editing: the constructor arguments
        ''' seed them, and only an OK close overwrites them.
        ''' </summary>
        Public Property DoorHeight As Double
        Public Property DoorWidth As Double

        ''' <param name="wallWidth">Wall thickness in mm (display only).</param>
        ''' <param name="doorH">Initial door height in mm.</param>
        ''' <param name="doorW">Initial door width in mm.</param>
        ''' <param name="units">Units used for display and input.</param>
        ''' <param name="owner">Optional owner form for centering.</param>
        Public Sub New(wallWidth As Double, doorH As Double, doorW As Double,
                       units As DrawingUnits,
                       Optional owner As Form = Nothing)

            DoorHeight = doorH
            DoorWidth = doorW
            _units = units

            Text = Loc.T("DrawDoorCommand_Dialog_Title")
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = If(owner IsNot Nothing,
            FormStartPosition.CenterParent,
            FormStartPosition.CenterScreen)
            ClientSize = New Size(310, 185)
            MaximizeBox = False : MinimizeBox = False
            BackColor = Color.FromArgb(40, 40, 55)
            ForeColor = Color.White

            Dim sym = UnitsSystem.UnitSymbol(units)
            Dim wDisp = UnitsSystem.FromInternalMm(wallWidth, units)
            Dim hDisp = UnitsSystem.FromInternalMm(doorH, units)
            Dim wDispDoor = UnitsSystem.FromInternalMm(doorW, units)

            ' Min/max in display units (generous range)
            Dim uMin As Decimal = CDec(UnitsSystem.FromInternalMm(1, units))
            ' The spin boxes accept 1 mm to 10000 mm expressed in display units, so the limits
            ' scale with the units. An initial door size outside this span cannot be shown,
            ' because NumericUpDown rejects a Value outside Minimum..Maximum.
            Dim uMax As Decimal = CDec(UnitsSystem.FromInternalMm(10000, units))

            ' Rows are stacked by advancing y: wall label at 12, height label at 42, height box at
            ' 62, width label at 98, width box at 118 and the buttons at 160, all inside the
            ' 185-pixel-high client area.
            Dim y = 12
            MkLbl(Loc.T("DrawDoorCommand_Dialog_WallThickness", wDisp.ToString("F2"), sym), 12, y, Color.Yellow) : y += 30
            MkLbl(Loc.T("DrawDoorCommand_Dialog_DoorHeight", sym), 12, y, Color.LightGray) : y += 20
            _nudH = MkNud(12, y, uMin, uMax, 3, hDisp) : y += 36
            MkLbl(Loc.T("DrawDoorCommand_Dialog_DoorWidth", sym), 12, y, Color.LightGray) : y += 20
            _nudW = MkNud(12, y, uMin, uMax, 3, wDispDoor) : y += 42

            Dim bOk As New Button With {
                .Text = Loc.T("Common_OK"), .Location = New Point(104, y), .Width = 80,
                .DialogResult = DialogResult.OK,
                .BackColor = Color.FromArgb(55, 90, 145), .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat
            }
            Dim bCancel As New Button With {
                .Text = Loc.T("Common_Cancel"), .Location = New Point(196, y), .Width = 90,
                .DialogResult = DialogResult.Cancel,
                .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.LightGray,
                .FlatStyle = FlatStyle.Flat
            }
            ' Enter triggers OK and Esc triggers Cancel; each button's DialogResult closes the
            ' form and sets the result that OnFormClosing checks.
            AcceptButton = bOk : CancelButton = bCancel
            Controls.AddRange({bOk, bCancel})
        End Sub

        Private Sub MkLbl(text As String, x As Integer, y As Integer, c As Color)
            Controls.Add(New Label With {.Text = text, .Location = New Point(x, y),
                                         .AutoSize = True, .ForeColor = c})
        End Sub

        Private Function MkNud(x As Integer, y As Integer,
                                min As Decimal, max As Decimal, dec As Integer,
                                val As Double) As NumericUpDown
            ' Minimum and Maximum are listed before Value, so the initializer assigns the range
            ' first; under the default range the initial value could be rejected. The step of 5
            ' and the three decimals are in display units.
            Dim n As New NumericUpDown With {
                .Location = New Point(x, y), .Width = 150,
                .Minimum = min, .Maximum = max, .DecimalPlaces = dec,
                .Value = CDec(val), .Increment = 5D,
                .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.White
            }
            Controls.Add(n)
            Return n
        End Function

        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            ' Only an OK close writes back; Cancel, Esc or the title-bar close leave the original
            ' millimetre values untouched.
            If DialogResult = DialogResult.OK Then
                ' Store back as mm internally
                DoorHeight = UnitsSystem.ToInternalMm(CDbl(_nudH.Value), _units)
                DoorWidth = UnitsSystem.ToInternalMm(CDbl(_nudW.Value), _units)
            End If
            MyBase.OnFormClosing(e)
        End Sub

    End Class

End Namespace
