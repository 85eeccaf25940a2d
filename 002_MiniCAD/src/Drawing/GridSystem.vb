' Snaps world points to a square grid and draws the visible grid. Snap always uses Spacing, while
' Draw may multiply it by 5 to keep lines apart on screen, so the drawn grid can be coarser than
' the snap grid.
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace MiniCAD.Drawing
Public Class GridSystem
    Public Property Spacing As Double = 100.0
    Public Property SnapEnabled As Boolean = True
    Public Property GridVisible As Boolean = True
    Public Property MinScreenSpacing As Double = 4

    ' Colori hoistati: ricreare Color.FromArgb ad ogni frame è superfluo.
    Private ReadOnly _gridColor As Color = Color.FromArgb(60, 80, 80, 100)
    Private ReadOnly _axisColor As Color = Color.FromArgb(120, 100, 120, 200)

    Public Function Snap(worldPt As PointF) As PointF
        If Not SnapEnabled Then Return worldPt
        ' Rounds to the nearest multiple. With Spacing 100, (149, -51) gives (100, -100), and an
        ' exact half such as 250 rounds to even, giving 200.
        Dim x = Math.Round(worldPt.X / Spacing) * Spacing
        Dim y = Math.Round(worldPt.Y / Spacing) * Spacing
        Return New PointF(CSng(x), CSng(y))
    End Function

    Public Sub Draw(g As Graphics, vp As Viewport)
        If Not GridVisible Then Return
        Dim screenSpacing = vp.WorldLenToScreen(Spacing)
        Dim effSpacing = Spacing
        ' Coarsens until lines are at least MinScreenSpacing pixels apart. For example, if 100
        ' units span 1.5 px, spacing grows to 500 (7.5 px).
        While screenSpacing < MinScreenSpacing
            effSpacing *= 5 : screenSpacing = vp.WorldLenToScreen(effSpacing)
        End While
        Dim tl = vp.ScreenToWorld(0, 0), br = vp.ScreenToWorld(vp.CanvasWidth, vp.CanvasHeight)
        Dim x0 = Math.Floor(tl.X / effSpacing) * effSpacing
        Dim y0 = Math.Floor(br.Y / effSpacing) * effSpacing
        Using minorPen As New Pen(_gridColor, 1), majorPen As New Pen(_axisColor, 1.5F)
            minorPen.DashStyle = DashStyle.Dot
            Dim x = x0
            While x <= br.X
                Dim p1 = vp.WorldToScreen(x, tl.Y), p2 = vp.WorldToScreen(x, br.Y)
                ' The 1% tolerance catches the line at zero despite rounding from the repeated
                ' additions, and draws that axis with the heavier pen.
                If Math.Abs(x) < effSpacing * 0.01 Then g.DrawLine(majorPen, p1, p2) Else g.DrawLine(minorPen, p1, p2)
                x += effSpacing
            End While
            Dim y = y0
            While y <= tl.Y
                Dim p1 = vp.WorldToScreen(x0, y), p2 = vp.WorldToScreen(br.X, y)
                If Math.Abs(y) < effSpacing * 0.01 Then g.DrawLine(majorPen, p1, p2) Else g.DrawLine(minorPen, p1, p2)
                y += effSpacing
            End While
        End Using
    End Sub
End Class
End Namespace
