' Lets the user draw a 3D box by clicking two opposite corners of its footprint and then typing a
' height. A state field records whether the first corner has been placed. While the second corner
' is pending, mouse moves update it and repaint so DrawPreview can show a dashed rectangle. The
' second click calls AskHeightAndCreate, which sizes the footprint, asks for the height through
' DimensionDialog3D and adds a BoxEntity3D with the current colour and layer.
Imports System.Drawing
Imports System.Windows.Forms
Imports MiniCAD.Entities
Imports MiniCAD.Drawing

Namespace MiniCAD.Commands

    ''' <summary>
    ''' Comando per disegnare un parallelepipedo (Box) 3D.
    ''' Click 1 = primo angolo base, Click 2 = angolo opposto → chiede H.
    ''' La Z base è 0.
    ''' </summary>
    Public Class DrawBox3DCommand
        Inherits CommandBase

        ''' <summary>
        ''' 0 waits for the first corner; 1 means the first corner is fixed and the second follows
        ''' the cursor.
        ''' </summary>
        Private _state As Integer = 0
        Private _corner1 As PointF
        Private _corner2 As PointF

        Public Sub New(canvas As Drawing.DrawingCanvas)
            MyBase.New(canvas)
        End Sub

        Public Overrides Sub Activate()
            MyBase.Activate()
            _state = 0
            SetPrompt("BOX 3D: Punto primo angolo")
        End Sub

        Public Overrides Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF)
            If e.Button = MouseButtons.Left Then
                Select Case _state
                    Case 0
                        _corner1 = worldPt
                        ' Seeding the second corner with the first keeps the preview at zero size
                        ' until the mouse moves.
                        _corner2 = worldPt
                        _state = 1
                        SetPrompt("BOX 3D: Punto angolo opposto")
                    Case 1
                        _corner2 = worldPt
                        AskHeightAndCreate()
                End Select
            End If
        End Sub

        Public Overrides Sub OnMouseMove(e As MouseEventArgs, worldPt As PointF)
            If _state = 1 Then
                _corner2 = worldPt
                _canvas.Invalidate()
            End If
        End Sub

        Public Overrides Sub OnMouseUp(e As MouseEventArgs, worldPt As PointF)
        End Sub

        Private Sub AskHeightAndCreate()
            ' The sides come from absolute corner differences, so the corners can be picked in any
            ' order: (10,20) and (30,60) give 20 by 40.
            Dim sW As Double = Math.Abs(_corner2.X - _corner1.X)
            Dim sL As Double = Math.Abs(_corner2.Y - _corner1.Y)
            If sW < 0.001 AndAlso sL < 0.001 Then
                SetPrompt("BOX 3D: Dimensione non valida. Riprova.")
                _state = 0 : SetPrompt("BOX 3D: Punto primo angolo") : Return
            End If
            ' A footprint that is flat in one direction becomes a square: corners (0,0) and (50,0)
            ' give 50 by 50.
            If sW < 0.001 Then sW = sL
            If sL < 0.001 Then sL = sW

            ' The width is offered as the default height.
            Using dlg As New DimensionDialog3D("Altezza parallelepipedo (H)", sW, Document.Units)
                If dlg.ShowDialog(_canvas) <> DialogResult.OK Then
                    Finish() : Return
                End If
                Dim hgt = dlg.Value
                If hgt <= 0 Then hgt = sW

                ' The box sits at the footprint midpoint, so the example corners above give a
                ' centre at (20,40).
                Dim cx As Double = (_corner1.X + _corner2.X) / 2.0
                Dim cy As Double = (_corner1.Y + _corner2.Y) / 2.0

                ' BoxEntity3D takes Z at the box's centre: half the height puts the base on Z = 0.
                Dim box As New BoxEntity3D(cx, cy, hgt / 2.0, sW, sL, hgt)
                box.EntityColor = Document.CurrentColor
                box.Layer = Document.CurrentLayer
                Document.AddEntity(box)
                _canvas.Invalidate()
            End Using
            Finish()
        End Sub

        Public Overrides Sub DrawPreview(g As Graphics, vp As Viewport)
            If _state = 1 Then
                Dim sp1 = vp.WorldToScreen(CDbl(_corner1.X), CDbl(_corner1.Y))
                Dim sp2 = vp.WorldToScreen(CDbl(_corner2.X), CDbl(_corner2.Y))
                Using pen As New Pen(Color.Yellow, 1) With {.DashStyle = Drawing2D.DashStyle.Dash}
                    ' Corners are sorted after the screen conversion, so the rectangle gets a
                    ' top-left origin and a positive size whichever way the mouse was dragged.
                    Dim x = CSng(Math.Min(sp1.X, sp2.X))
                    Dim y = CSng(Math.Min(sp1.Y, sp2.Y))
                    g.DrawRectangle(pen, x, y, CSng(Math.Abs(sp2.X - sp1.X)), CSng(Math.Abs(sp2.Y - sp1.Y)))
                End Using
            End If
        End Sub
    End Class

End Namespace
