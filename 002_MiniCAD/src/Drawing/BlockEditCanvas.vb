' Paints a block in edit mode on a darker background and overlays a marker at BasePoint after the
' inherited canvas has drawn.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Namespace MiniCAD.Drawing
Public Class BlockEditCanvas
    Inherits DrawingCanvas

    Public Property BasePoint As PointF = PointF.Empty

    Public Sub New()
        ' Sfondo diverso dal canvas principale per segnalare "modalità block edit"
        Me.BackColor = Color.FromArgb(26, 30, 46)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' Disegna il marcatore del punto base
        DrawBasePointMarker(e.Graphics)
    End Sub

    Private Sub DrawBasePointMarker(g As Graphics)
        ' BasePoint is a world point mapped through the inherited viewport on each paint, so the
        ' marker follows pan and zoom at a fixed pixel size.
        Dim sp As PointF = MyBase.Viewport.WorldToScreen(BasePoint.X, BasePoint.Y)
        g.SmoothingMode = SmoothingMode.AntiAlias
        Using pen As New Pen(Color.FromArgb(220, 165, 0), 1.5F) ' ambra
            ' Croce
            g.DrawLine(pen, sp.X - 14, sp.Y, sp.X + 14, sp.Y)
            g.DrawLine(pen, sp.X, sp.Y - 14, sp.X, sp.Y + 14)
            ' Cerchio centrale
            g.DrawEllipse(pen, sp.X - 5, sp.Y - 5, 10, 10)
        End Using
        Using fnt As New Font("Segoe UI", 7.0F)
            ' The label sits 17 px right of the center, just past the end of the 14 px cross arm.
            g.DrawString("● BasePoint", fnt, Brushes.Goldenrod,
                         sp.X + 17, sp.Y - 7)
        End Using
    End Sub
End Class
End Namespace
