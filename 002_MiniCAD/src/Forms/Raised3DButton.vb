' A button painted as a raised 3-D pad. Mouse events keep hover and pressed flags and ask for a
' repaint. OnPaint picks a fill colour (grey when disabled, lighter on hover) and draws the pad
' with Button3DPainter.DrawRaised. Inside the returned face it then draws either BackgroundImage,
' scaled to fit, or the centred Text. An image takes precedence over the text.
Option Strict Off

Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace MiniCAD.Forms

    ''' <summary>
    ''' Thin reusable button wrapper that paints as a raised 3-D pad,
    ''' giving the popups a consistent tactile feel.
    ''' </summary>
    Friend Class Raised3DButton
        Inherits Button

        Private _hover As Boolean
        Private _pressed As Boolean

        Public Sub New()
            SetStyle(ControlStyles.AllPaintingInWmPaint Or
                     ControlStyles.OptimizedDoubleBuffer Or
                     ControlStyles.UserPaint Or
                     ControlStyles.ResizeRedraw, True)
        End Sub

        Protected Overrides Sub OnMouseEnter(e As EventArgs)
            _hover = True
            Invalidate()
            MyBase.OnMouseEnter(e)
        End Sub

        Protected Overrides Sub OnMouseLeave(e As EventArgs)
            _hover = False
            ' Leaving also clears the pressed flag, so dragging off the button while holding the
            ' mouse button shows the pad raised again.
            _pressed = False
            Invalidate()
            MyBase.OnMouseLeave(e)
        End Sub

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            If e.Button = System.Windows.Forms.MouseButtons.Left Then
                _pressed = True
                Invalidate()
            End If
            MyBase.OnMouseDown(e)
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            ' Cleared on release of any mouse button, not only the left one.
            _pressed = False
            Invalidate()
            MyBase.OnMouseUp(e)
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim g = e.Graphics
            ' DrawRaised leaves the area outside the face and shadow unpainted, so clearing to the
            ' parent's colour makes those corners blend in.
            g.Clear(If(Parent IsNot Nothing, Parent.BackColor, BackColor))

            Dim fill As Color = Me.BackColor
            If Not Enabled Then
                fill = Color.FromArgb(55, 55, 55)
            ElseIf _hover Then
                ' Shade moves each channel 15% toward 255; for example, a red value of 100 becomes
                ' 100 + 155 * 0.15 = 123.25, and CInt rounds it to 123.
                fill = Button3DPainter.Shade(Me.BackColor, 0.15F)
            End If

            ' A disabled button is never drawn as pressed.
            Dim bounds = Button3DPainter.DrawRaised(g,
                                                    ClientRectangle,
                                                    fill,
                                                    _pressed AndAlso Enabled)

            Dim content = Rectangle.Inflate(bounds, -4, -4)
            If BackgroundImage IsNot Nothing Then
                Dim source = BackgroundImage
                ' Scales the image to fit while keeping its shape: a 64x32 image in a 30x30 area
                ' gives scale min(0.469, 0.938) = 0.469, so it is drawn 30x15 and centred 7 px
                ' down.
                Dim scale = Math.Min(CSng(content.Width) / source.Width,
                                     CSng(content.Height) / source.Height)
                Dim dw = CInt(source.Width * scale)
                Dim dh = CInt(source.Height * scale)
                Dim dest = New Rectangle(content.X + (content.Width - dw) \ 2,
                                         content.Y + (content.Height - dh) \ 2,
                                         dw, dh)
                g.InterpolationMode = InterpolationMode.HighQualityBicubic
                If Enabled Then
                    g.DrawImage(source, dest)
                Else
                    ' DrawImageDisabled draws an image at its own size at a point, so the image is
                    ' first scaled into a bitmap of the target size. Math.Max keeps that bitmap at
                    ' least 1x1.
                    Using scaled As New Bitmap(Math.Max(dw, 1), Math.Max(dh, 1))
                        Using sg = Graphics.FromImage(scaled)
                            sg.InterpolationMode = InterpolationMode.HighQualityBicubic
                            sg.DrawImage(source, 0, 0, scaled.Width, scaled.Height)
                        End Using
                        ControlPaint.DrawImageDisabled(g, scaled, dest.X, dest.Y, fill)
                    End Using
                End If
            ElseIf Not String.IsNullOrEmpty(Text) Then
                ' The text is centred in the pad face, so it moves together with the face when the
                ' button is pressed.
                TextRenderer.DrawText(g, Text, Font, bounds,
                                      If(Enabled, ForeColor, Color.FromArgb(130, 130, 130)),
                                      TextFormatFlags.HorizontalCenter Or
                                      TextFormatFlags.SingleLine Or
                                      TextFormatFlags.VerticalCenter Or
                                      TextFormatFlags.NoPadding)
            End If
        End Sub

    End Class
End Namespace
