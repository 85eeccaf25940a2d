' Provides the cone command and the small height dialog that the box, cone and cylinder commands
' share. The cone command takes a base centre and a point on the rim, and it previews the base as
' a dashed circle with its radius line. On the second click it asks for the height and adds a
' ConeEntity3D at Z 0. DimensionDialog3D shows its value in the document's display units but hands
' it back in internal millimetres, so its callers work only in millimetres.
Imports System.Drawing
Imports System.Windows.Forms
Imports MiniCAD.Entities
Imports MiniCAD.Drawing
Imports MiniCAD.Localization

Namespace MiniCAD.Commands

    ''' <summary>
    ''' Comando per disegnare un cono 3D.
    ''' Click 1 = centro base, Click 2 = punto sul raggio base → chiede H.
    ''' </summary>
    Public Class DrawCone3DCommand
        Inherits CommandBase

        ''' <summary>
        ''' 0 waits for the centre; 1 means the centre is fixed and the rim point follows the
        ''' cursor.
        ''' </summary>
        Private _state As Integer = 0
        Private _center As PointF
        Private _radiusPt As PointF

        Public Sub New(canvas As Drawing.DrawingCanvas)
            MyBase.New(canvas)
        End Sub

        Public Overrides Sub Activate()
            MyBase.Activate()
            _state = 0
            SetPrompt(Loc.T("DrawCone3DCommand_Prompt_CenterPoint"))
        End Sub

        Public Overrides Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF)
            If e.Button = MouseButtons.Left Then
                Select Case _state
                    Case 0
                        _center = worldPt
                        _radiusPt = worldPt
                        _state = 1
                        SetPrompt(Loc.T("DrawCone3DCommand_Prompt_RadiusPoint"))
                    Case 1
                        _radiusPt = worldPt
                        AskHeightAndCreate()
                End Select
            End If
        End Sub

        Public Overrides Sub OnMouseMove(e As MouseEventArgs, worldPt As PointF)
            If _state = 1 Then
                _radiusPt = worldPt
                _canvas.Invalidate()
            End If
        End Sub

        Public Overrides Sub OnMouseUp(e As MouseEventArgs, worldPt As PointF)
        End Sub

        Private Sub AskHeightAndCreate()
            Dim dx As Double = _radiusPt.X - _center.X
            Dim dy As Double = _radiusPt.Y - _center.Y
            ' The radius is the planar distance between the clicks: centre (0,0) and rim point
            ' (3,4) give 5.
            Dim r = Math.Sqrt(dx * dx + dy * dy)
            ' A near-zero radius restarts from the centre prompt without leaving the command.
            If r < 0.001 Then
                _state = 0 : SetPrompt(Loc.T("DrawCone3DCommand_Prompt_CenterPoint")) : Return
            End If

            ' The diameter is offered as the default height, so the example above proposes 10.
            Using dlg As New DimensionDialog3D(Loc.T("DrawCone3DCommand_Label_ConeHeight"), r * 2, Document.Units)
                If dlg.ShowDialog(_canvas) <> DialogResult.OK Then
                    Finish() : Return
                End If
                Dim h = dlg.Value
                If h <= 0 Then h = r * 2

                Dim cone As New ConeEntity3D(_center.X, _center.Y, 0, r, h)
                cone.EntityColor = Document.CurrentColor
                cone.Layer = Document.CurrentLayer
                Document.AddEntity(cone)
                _canvas.Invalidate()
            End Using
            Finish()
        End Sub

        Public Overrides Sub DrawPreview(g As Graphics, vp As Viewport)
            If _state = 1 Then
                Dim sc = vp.WorldToScreen(CDbl(_center.X), CDbl(_center.Y))
                Dim sr = vp.WorldToScreen(CDbl(_radiusPt.X), CDbl(_radiusPt.Y))
                ' The radius is measured again in screen pixels so the circle matches the current
                ' zoom, and the ellipse is drawn inside its bounding square around the centre.
                Dim pr = CSng(Math.Sqrt((sr.X - sc.X) ^ 2 + (sr.Y - sc.Y) ^ 2))
                Using pen As New Pen(Color.Yellow, 1) With {.DashStyle = Drawing2D.DashStyle.Dash}
                    g.DrawEllipse(pen, sc.X - pr, sc.Y - pr, pr * 2, pr * 2)
                    g.DrawLine(pen, sc, sr)
                End Using
            End If
        End Sub
    End Class

    ''' <summary>Dialog per inserire una dimensione 3D in mm DXF.</summary>
    Friend Class DimensionDialog3D
        Inherits Form

        Private _num As NumericUpDown
        Private _units As DrawingUnits

        ''' <summary>
        ''' Keeps its initial value unless the dialog closes with OK, so callers check the dialog
        ''' result before reading it.
        ''' </summary>
        Public Property Value As Double = 10.0

        Public Sub New(label As String, defaultValueMm As Double, units As DrawingUnits)
            _units = units
            Me.Text = Loc.T("DimensionDialog3D_Title")
            Me.FormBorderStyle = FormBorderStyle.FixedDialog
            Me.StartPosition = FormStartPosition.CenterParent
            Me.ClientSize = New Size(280, 100)
            Me.MaximizeBox = False : Me.MinimizeBox = False
            Dim unitSym = UnitsSystem.UnitSymbol(units)
            ' The default arrives in millimetres and is converted for display, so the spinner
            ' works in display units with three decimals.
            Dim converted = UnitsSystem.FromInternalMm(defaultValueMm, units)
            Dim lbl As New Label() With {.Text = $"{label} ({unitSym})",
                                         .Location = New Point(10, 18), .AutoSize = True, .ForeColor = Color.Black}
            ' The spinner's minimum keeps the entered value above zero.
            _num = New NumericUpDown() With {.Location = New Point(10, 40), .Width = 160,
                                             .Minimum = 0.001D, .Maximum = 100000000D, .DecimalPlaces = 3,
                                             .Value = CDec(converted), .Increment = 1.0D}
            Dim ok As New Button() With {.Text = Loc.T("Common_OK"), .Location = New Point(100, 68), .DialogResult = DialogResult.OK}
            Dim ca As New Button() With {.Text = Loc.T("Common_Cancel"), .Location = New Point(185, 68), .DialogResult = DialogResult.Cancel}
            ' Enter and Esc map to the OK and Cancel buttons, whose DialogResult closes the modal
            ' dialog.
            Me.AcceptButton = ok : Me.CancelButton = ca
            Me.Controls.AddRange({lbl, _num, ok, ca})
        End Sub

        ''' <summary>
        ''' The value is converted back to millimetres here, while the spinner still exists, so it
        ''' is ready when ShowDialog returns to the caller.
        ''' </summary>
        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            If DialogResult = DialogResult.OK Then
                Value = UnitsSystem.ToInternalMm(Convert.ToDouble(_num.Value), _units)
            End If
            MyBase.OnFormClosing(e)
        End Sub
    End Class

End Namespace
