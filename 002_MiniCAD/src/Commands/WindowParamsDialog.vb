' Collects the sill height, window height and window width for a window in the drawing's display
' units. The constructor converts the three incoming millimetre values and the wall width to those
' units and builds a numeric box for each of the three values. The wall width is shown only as a
' label. When the form closes with OK, OnFormClosing converts the boxes back to millimetres and
' stores them in the public properties. On any other close, those properties keep the values the
' constructor was given.
Imports System.Drawing
Imports System.Windows.Forms
Imports MiniCAD.Drawing
Imports MiniCAD.Localization

Namespace MiniCAD.Commands
Class WindowParamsDialog

    Public Property SillHeight As Double
    Public Property WindowHeight As Double
    Public Property WindowWidth As Double

    ''' <summary>
    ''' Saved so that OnFormClosing converts back with the same units the boxes were filled in.
    ''' </summary>
    Private _units As DrawingUnits

    Public Sub New(wallWidth As Double, sillH As Double, winH As Double, winW As Double, units As DrawingUnits, Optional owner As Form = Nothing)
        SillHeight = sillH : WindowHeight = winH : WindowWidth = winW
        _units = units

        Text = Loc.T("DrawWindowCommand_Dialog_Title")
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = If(owner IsNot Nothing, FormStartPosition.CenterParent, FormStartPosition.CenterScreen)
        ClientSize = New Size(310, 230)
        MaximizeBox = False : MinimizeBox = False
        BackColor = Color.FromArgb(40, 40, 55) : ForeColor = Color.White

        Dim sym As String = UnitsSystem.UnitSymbol(units)

        Dim dispWall As Double = UnitsSystem.FromInternalMm(wallWidth, units)
        Dim dispSill As Double = UnitsSystem.FromInternalMm(sillH, units)
        Dim dispWinH As Double = UnitsSystem.FromInternalMm(winH, units)
        Dim dispWinW As Double = UnitsSystem.FromInternalMm(winW, units)

        ' Each limit is a millimetre value converted to display units. Sill height may be zero,
        ' window height and width must be at least 1 mm, and all three are capped at 10000 mm.
        Dim dispMin As Decimal = CDec(UnitsSystem.FromInternalMm(0, units))
        Dim dispHMin As Decimal = CDec(UnitsSystem.FromInternalMm(1, units))
        Dim dispMax As Decimal = CDec(UnitsSystem.FromInternalMm(10000, units))

        ' Controls stack down from y = 12: each label sits 20 pixels above its box, and the next
        ' label starts 36 pixels below that box. Wall thickness is displayed only and is never
        ' edited or returned.
        Dim y = 12 : MkLbl(Loc.T("DrawWindowCommand_Dialog_WallThickness", dispWall.ToString("F2"), sym), 12, y, Color.SkyBlue)
        y += 30 : MkLbl(Loc.T("DrawWindowCommand_Dialog_SillHeight", sym), 12, y, Color.LightGray)
        y += 20 : _nudSill = MkNud(12, y, dispMin, dispMax, 3, dispSill)
        y += 36 : MkLbl(Loc.T("DrawWindowCommand_Dialog_WindowHeight", sym), 12, y, Color.LightGray)
        y += 20 : _nudWinH = MkNud(12, y, dispHMin, dispMax, 3, dispWinH)
        y += 36 : MkLbl(Loc.T("DrawWindowCommand_Dialog_WindowWidth", sym), 12, y, Color.LightGray)
        y += 20 : _nudWinW = MkNud(12, y, dispHMin, dispMax, 3, dispWinW)

        y += 42
        Dim btnOk As New Button With {
            .Text = Loc.T("Common_OK"),
            .Location = New Point(104, y), .Width = 80,
            .DialogResult = DialogResult.OK,
            .BackColor = Color.FromArgb(55, 90, 145),
            .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat
        }
        Dim btnCan As New Button With {
            .Text = Loc.T("Common_Cancel"),
            .Location = New Point(196, y), .Width = 90,
            .DialogResult = DialogResult.Cancel,
            .BackColor = Color.FromArgb(55, 55, 70),
            .ForeColor = Color.LightGray, .FlatStyle = FlatStyle.Flat
        }
        AcceptButton = btnOk : CancelButton = btnCan
        Controls.AddRange(New Control() {btnOk, btnCan})
    End Sub

    Private Sub MkLbl(text As String, x As Integer, y As Integer, c As Color)
        Controls.Add(New Label With {.Text = text, .Location = New Point(x, y), .AutoSize = True, .ForeColor = c})
    End Sub

    Private Function MkNud(x As Integer, y As Integer, min As Decimal, max As Decimal, dec As Integer, val As Double) As NumericUpDown
        ' Minimum and Maximum are assigned before Value, so the range check uses them. A starting
        ' value outside that range makes NumericUpDown throw. The step of 5 is in display units,
        ' not millimetres.
        Dim n As New NumericUpDown With {
            .Location = New Point(x, y), .Width = 150,
            .Minimum = min, .Maximum = max, .DecimalPlaces = dec,
            .Value = CDec(val), .Increment = 5,
            .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.White
        }
        Controls.Add(n) : Return n
    End Function

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' DialogResult comes from the clicked button, or from Enter and Escape through
        ' AcceptButton and CancelButton.
        If DialogResult = DialogResult.OK Then
            SillHeight = UnitsSystem.ToInternalMm(CDbl(_nudSill.Value), _units)
            WindowHeight = UnitsSystem.ToInternalMm(CDbl(_nudWinH.Value), _units)
            WindowWidth = UnitsSystem.ToInternalMm(CDbl(_nudWinW.Value), _units)
        End If
        MyBase.OnFormClosing(e)
    End Sub
End Class
End Namespace
