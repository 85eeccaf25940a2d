' Collects camera and target positions for a perspective view through six spinners laid out top to
' bottom with a running vertical offset. Each default arrives in millimetres and is converted to
' the drawing's unit for display by AddField. OnFormClosing converts the spinner values back to
' millimetres, but only when the dialog closes with OK. The window height is derived from the
' final offset, so it always fits the buttons.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports MiniCAD.Drawing
Imports MiniCAD.Localization

Namespace MiniCAD.Forms
    ''' <summary>
    '''   Modal dialog to enter the parameters for the perspective view:
    '''   - camera (eye) position: X, Y, height
    '''   - camera target      : X, Y, height
    '''   All values are entered in the drawing's unit and returned in millimetres
    '''   through the public properties <see cref="CameraX"/> / <see cref="CameraY"/>
    '''   / <see cref="CameraHeight"/> and <see cref="TargetX"/> / <see cref="TargetY"/>
    '''   / <see cref="TargetHeight"/>.
    ''' </summary>
    Friend Class PerspectiveParamsDialog
        Inherits Form

        Private _numCamX, _numCamY, _numCamZ As NumericUpDown
        Private _numTgtX, _numTgtY, _numTgtZ As NumericUpDown
        Private ReadOnly _units As DrawingUnits

        Public Sub New(defCamX As Double, defCamY As Double, defCamZ As Double,
                       defTgtX As Double, defTgtY As Double, defTgtZ As Double,
                       units As DrawingUnits)
            ' This must be set before any AddField call, because AddField converts each default
            ' using it.
            _units = units
            Text = Loc.T("PerspectiveParamsDialog_Title")
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterParent
            MaximizeBox = False
            MinimizeBox = False
            BackColor = Color.FromArgb(40, 40, 55)
            ForeColor = Color.White

            Dim sym = UnitsSystem.UnitSymbol(units)
            ' The running offset advances 22 after a heading, 30 per field, and 36 or 40 between
            ' groups. Tracing it: headings sit at 12 and 130, fields at 34, 64, 94, 152, 182 and
            ' 212, and the buttons at 252.
            Dim y = 12

            Dim lblCam = New Label() With {
                .Text = Loc.T("PerspectiveParamsDialog_Lbl_Camera"),
                .Location = New Point(12, y),
                .AutoSize = True,
                .ForeColor = Color.White,
                .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)
            }
            Controls.Add(lblCam)
            y += 22
            _numCamX = AddField($"X ({sym})", y, defCamX) : y += 30
            _numCamY = AddField($"Y ({sym})", y, defCamY) : y += 30
            _numCamZ = AddField(Loc.T("PerspectiveParamsDialog_Lbl_AltezzaOcchi", sym), y, defCamZ) : y += 36

            Dim lblTgt = New Label() With {
                .Text = Loc.T("PerspectiveParamsDialog_Lbl_Target"),
                .Location = New Point(12, y),
                .AutoSize = True,
                .ForeColor = Color.White,
                .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)
            }
            Controls.Add(lblTgt)
            y += 22
            _numTgtX = AddField($"X ({sym})", y, defTgtX) : y += 30
            _numTgtY = AddField($"Y ({sym})", y, defTgtY) : y += 30
            _numTgtZ = AddField(Loc.T("PerspectiveParamsDialog_Lbl_Altezza", sym), y, defTgtZ) : y += 40

            Dim btnOk = New Button() With {
                .Text = Loc.T("PerspectiveParamsDialog_Btn_Genera"),
                .Location = New Point(150, y),
                .Width = 85,
                .Height = 28,
                .DialogResult = DialogResult.OK,
                .BackColor = Color.FromArgb(45, 120, 70),
                .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat
            }
            Dim btnCancel = New Button() With {
                .Text = Loc.T("Common_Cancel"),
                .Location = New Point(242, y),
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

            ' The height is set last so it reflects the final offset: 252 + 40 gives a client
            ' height of 292.
            ClientSize = New Size(340, y + 40)
        End Sub

        ''' <summary>
        ''' AddField adds a label and a spinner on row y and returns the spinner. The label is
        ''' nudged down 3 pixels so its text lines up with the spinner. Each spinner accepts
        ''' ±1,000,000,000 in display units, shows one decimal and steps by 10.
        ''' </summary>
        Private Function AddField(label As String, y As Integer,
                                  defaultValueMm As Double) As NumericUpDown
            Dim lbl = New Label() With {
                .Text = label,
                .Location = New Point(12, y + 3),
                .Width = 140,
                .ForeColor = Color.LightGray
            }
            Controls.Add(lbl)

            Dim num = New NumericUpDown() With {
                .Location = New Point(158, y),
                .Width = 160,
                .Minimum = CDec(-1000000000),
                .Maximum = CDec(1000000000),
                .DecimalPlaces = 1,
                .Increment = 10,
                .Value = CDec(UnitsSystem.FromInternalMm(defaultValueMm, _units))
            }
            Controls.Add(num)
            Return num
        End Function

        ''' <summary>
        ''' Decimal values are converted to Double and back to millimetres, the inverse of the
        ''' conversion done in AddField.
        ''' </summary>
        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            If DialogResult = DialogResult.OK Then
                CameraX = UnitsSystem.ToInternalMm(CDbl(_numCamX.Value), _units)
                CameraY = UnitsSystem.ToInternalMm(CDbl(_numCamY.Value), _units)
                CameraHeight = UnitsSystem.ToInternalMm(CDbl(_numCamZ.Value), _units)
                TargetX = UnitsSystem.ToInternalMm(CDbl(_numTgtX.Value), _units)
                TargetY = UnitsSystem.ToInternalMm(CDbl(_numTgtY.Value), _units)
                TargetHeight = UnitsSystem.ToInternalMm(CDbl(_numTgtZ.Value), _units)
            End If
            MyBase.OnFormClosing(e)
        End Sub

        ''' <summary>
        ''' These are in millimetres and are assigned only on an OK close; otherwise they stay 0.
        ''' </summary>
        Public Property CameraX As Double
        Public Property CameraY As Double
        Public Property CameraHeight As Double
        Public Property TargetX As Double
        Public Property TargetY As Double
        Public Property TargetHeight As Double
    End Class
End Namespace
