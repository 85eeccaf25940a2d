' Lets the user mark a rectangle on the canvas with two left clicks and hands it to AreaPicked
' handlers in world coordinates. The first click stores a corner and moves to phase 1. After that,
' mouse moves track the cursor and repaint, and DrawPreview shades the rectangle between the
' stored corner and the cursor. The second click normalizes the two corners, raises the event and
' finishes the command.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports MiniCAD.Drawing
Imports MiniCAD.Entities

Namespace MiniCAD.Commands

    ''' <summary>
    ''' Comando per selezionare visivamente l'area da esportare come immagine (PNG/JPG).
    ''' Al completamento, invoca <see cref="AreaPicked"/> con il RectangleF in coordinate world.
    ''' ESC annulla senza generare evento.
    ''' </summary>
    Public Class PickImageExportAreaCommand
        Inherits CommandBase

        Public Event AreaPicked(sender As Object, rect As RectangleF)

        ' 0 = attesa primo angolo, 1 = attesa secondo angolo
        Private _phase As Integer = 0
        Private _corner1 As PointF
        Private _currentPt As PointF

        ''' <summary>
        ''' A low alpha keeps the fill translucent, so the drawing stays visible under the
        ''' selection.
        ''' </summary>
        Private ReadOnly _fill As New SolidBrush(Color.FromArgb(30, 0, 120, 255))
        Private ReadOnly _pen As New Pen(Color.DeepSkyBlue, 1.0F)

        Public Sub New(canvas As DrawingCanvas)
            MyBase.New(canvas)
        End Sub

        Public Overrides Sub Activate()
            MyBase.Activate()
            _phase = 0
            SetPrompt("ESPORTA IMMAGINE: Clicca il primo angolo dell'area da esportare  [Esc=annulla]")
        End Sub

        Public Overrides Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF)
            If e.Button <> MouseButtons.Left Then Return

            Select Case _phase
                Case 0
                    _corner1 = worldPt
                    ' Seeding the tracked point with the corner makes the first preview a
                    ' zero-size rectangle instead of one that reaches a stale cursor position.
                    _currentPt = worldPt
                    _phase = 1
                    SetPrompt("ESPORTA IMMAGINE: Clicca il secondo angolo dell'area da esportare  [Esc=annulla]")
                    _canvas.Invalidate()

                Case 1
                    ' Uses the click point, not the last tracked point. Two clicks on the same
                    ' spot raise an empty rectangle.
                    Dim rect = MakeRect(_corner1, worldPt)
                    RaiseEvent AreaPicked(Me, rect)
                    Finish()
            End Select
        End Sub

        Public Overrides Sub OnMouseMove(e As MouseEventArgs, worldPt As PointF)
            _currentPt = worldPt
            If _phase = 1 Then _canvas.Invalidate()
        End Sub

        Public Overrides Sub OnMouseUp(e As MouseEventArgs, worldPt As PointF)
        End Sub

        Public Overrides Sub DrawPreview(g As Graphics, vp As Viewport)
            If _phase <> 1 Then Return

            ' Corners are converted to screen space before they are ordered, so width and height
            ' stay non-negative in any orientation the viewport mapping gives.
            Dim s1 = vp.WorldToScreen(_corner1)
            Dim s2 = vp.WorldToScreen(_currentPt)
            Dim rect As New RectangleF(
                Math.Min(s1.X, s2.X), Math.Min(s1.Y, s2.Y),
                Math.Abs(s2.X - s1.X), Math.Abs(s2.Y - s1.Y))

            g.FillRectangle(_fill, rect)
            g.DrawRectangle(_pen, rect.X, rect.Y, rect.Width, rect.Height)
        End Sub

        ''' <summary>
        ''' Orders the corners into a top-left origin and a positive size: (10,5) and (2,8) give
        ''' X=2, Y=5, width 8 and height 3.
        ''' </summary>
        Private Shared Function MakeRect(p1 As PointF, p2 As PointF) As RectangleF
            Return New RectangleF(
                Math.Min(p1.X, p2.X), Math.Min(p1.Y, p2.Y),
                Math.Abs(p2.X - p1.X), Math.Abs(p2.Y - p1.Y))
        End Function

    End Class

End Namespace
