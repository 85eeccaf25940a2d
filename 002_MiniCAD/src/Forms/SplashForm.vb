' Shows a borderless, topmost splash window that draws a logo image with its border-connected
' background made see-through, or a centred title text when the image file is absent. The
' constructor processes the image, sizes and centres the window, and starts a 1.5 s timer that
' hands the form to FormFadeHelper.FadeOutAndClose. Background pixels cleared by RemoveOuterWhite
' paint as KeyColor and therefore vanish through TransparencyKey.
Option Strict On
Option Explicit On

Namespace MiniCAD.Forms
Partial Friend Class SplashForm

    Private _img As Bitmap
    ''' <summary>
    ''' This colour is used as both BackColor and TransparencyKey, so every client pixel left in
    ''' exactly this colour is see-through, including any such pixel in the image itself.
    ''' </summary>
    Private Shared ReadOnly KeyColor As Color = Color.FromArgb(1, 0, 1)

    Public Sub New()
        FormBorderStyle = Windows.Forms.FormBorderStyle.None
        StartPosition = Windows.Forms.FormStartPosition.CenterScreen
        BackColor = KeyColor
        TransparencyKey = KeyColor
        ShowInTaskbar = False
        TopMost = True
        DoubleBuffered = True

        Dim imgPath As String = IO.Path.Combine(
            IO.Path.GetDirectoryName(Application.ExecutablePath),
            "Resources", "MiniKad.png")

        If IO.File.Exists(imgPath) Then
            Using raw As New Bitmap(imgPath)
                _img = RemoveOuterWhite(raw)
            End Using
            ' The width is fixed at 600 and the height follows the image's aspect ratio. For
            ' example, an 800x500 image gives a ratio of 0.625 and a 600x375 window.
            Dim ratio As Double = CDbl(_img.Height) / CDbl(_img.Width)
            Size = New Size(600, CInt(600 * ratio))
        Else
            Size = New Size(600, 380)
        End If

        ' Centres the window on the primary screen's working area. For example, a 1920x1040 area
        ' and a 600x375 window give a location of (660, 332).
        Dim wa = Screen.PrimaryScreen.WorkingArea
        Location = New Point(
            wa.Left + (wa.Width - Width) \ 2,
            wa.Top + (wa.Height - Height) \ 2)

        ' The countdown starts at construction. The fade begins 1.5 s later through the message
        ' loop, and the fade itself closes the form.
        Dim closeTimer As New Timer With {.Interval = 1500}
        AddHandler closeTimer.Tick, Sub(sender As Object, e As EventArgs)
                                        closeTimer.Stop()
                                        FormFadeHelper.FadeOutAndClose(Me)
                                    End Sub
        closeTimer.Start()
    End Sub

    ''' <summary>
    ''' Flood-fills from the four corners with a breadth-first queue. Every pixel reachable through
    ''' 4-neighbours whose colour is within 15 per channel of the top-left pixel is cleared to fully
    ''' transparent. Pixels of that colour that are enclosed by other content are never reached and
    ''' stay opaque. A corner that does not match is marked visited but never spreads.
    ''' </summary>
    Private Shared Function RemoveOuterWhite(src As Bitmap) As Bitmap
        Dim out As New Bitmap(src.Width, src.Height, Imaging.PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(out)
            g.DrawImage(src, 0, 0)
        End Using

        Dim data = out.LockBits(New Rectangle(0, 0, out.Width, out.Height),
                                Imaging.ImageLockMode.ReadWrite,
                                Imaging.PixelFormat.Format32bppArgb)
        Dim stride As Integer = data.Stride
        ' Rows are indexed by stride, which can exceed width*4. In Format32bppArgb each pixel is
        ' stored as the bytes B, G, R, A.
        Dim px(stride * out.Height - 1) As Byte
        System.Runtime.InteropServices.Marshal.Copy(data.Scan0, px, 0, px.Length)

        Dim b0 = px(0), g0 = px(1), r0 = px(2)
        Dim visited(out.Width - 1, out.Height - 1) As Boolean
        Dim queue As New Queue(Of Point)

        For Each corner In {New Point(0, 0), New Point(out.Width - 1, 0),
                            New Point(0, out.Height - 1), New Point(out.Width - 1, out.Height - 1)}
            If Not visited(corner.X, corner.Y) Then
                queue.Enqueue(corner)
                ' Marking pixels on enqueue means each one is queued at most once, so coinciding
                ' corners of a one-pixel-wide or one-pixel-tall image are not added twice.
                visited(corner.X, corner.Y) = True
            End If
        Next

        Dim w2 As Integer = out.Width, h2 As Integer = out.Height
        While queue.Count > 0
            Dim pt = queue.Dequeue()
            Dim x As Integer = pt.X, y As Integer = pt.Y
            Dim idx As Integer = y * stride + x * 4
            Dim b As Byte = px(idx), gv As Byte = px(idx + 1), r As Byte = px(idx + 2)
            If Math.Abs(CInt(r) - CInt(r0)) <= 15 AndAlso
               Math.Abs(CInt(gv) - CInt(g0)) <= 15 AndAlso
               Math.Abs(CInt(b) - CInt(b0)) <= 15 Then
                px(idx) = 0 : px(idx + 1) = 0 : px(idx + 2) = 0 : px(idx + 3) = 0
                For Each n In {New Point(x - 1, y), New Point(x + 1, y),
                                New Point(x, y - 1), New Point(x, y + 1)}
                    If n.X >= 0 AndAlso n.X < w2 AndAlso n.Y >= 0 AndAlso n.Y < h2 AndAlso
                       Not visited(n.X, n.Y) Then
                        visited(n.X, n.Y) = True
                        queue.Enqueue(n)
                    End If
                Next
            End If
        End While

        System.Runtime.InteropServices.Marshal.Copy(px, 0, data.Scan0, px.Length)
        out.UnlockBits(data)
        Return out
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        If _img IsNot Nothing Then
            e.Graphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            e.Graphics.DrawImage(_img, New Rectangle(0, 0, ClientSize.Width, ClientSize.Height))
            DrawVersion(e.Graphics)
        Else
            Using f As New Font("Segoe UI", 28, FontStyle.Bold)
                Dim txt As String = "MiniCAD"
                Dim sz = e.Graphics.MeasureString(txt, f)
                e.Graphics.DrawString(txt, f, Brushes.White,
                                  (ClientSize.Width - sz.Width) / 2,
                                  (ClientSize.Height - sz.Height) / 2)
            End Using
        End If
    End Sub

    Private Sub DrawVersion(g As Graphics)
        ' Positions are given in a reference frame 1619 units wide and scaled to the client width.
        ' At 600 px, s ≈ 0.3706, so the text's right edge sits 6 px left of x ≈ 472.1, and the
        ' text is vertically centred on y ≈ 329.6.
        Dim s As Double = ClientSize.Width / 1619.0
        Dim pad As Single = CSng(1274.0 * s)
        Dim midY As Single = CSng(889.5 * s)

        Dim ver As String = "v" & My.Application.Info.Version.ToString()
        Using f As New Font("Segoe UI", 8, FontStyle.Bold Or FontStyle.Italic)
            Dim sz = g.MeasureString(ver, f)
            Dim x As Single = pad - sz.Width - 6
            Dim y As Single = midY - sz.Height / 2
            g.DrawString(ver, f, Brushes.White, x, y)
        End Using
    End Sub

End Class
End Namespace
