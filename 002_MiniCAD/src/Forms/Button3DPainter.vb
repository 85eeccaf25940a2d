Option Strict Off

Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace MiniCAD.Forms

    ''' <summary>
    ''' Shared 3-D raised-pad renderer used by the flyout list-item chips
    ''' and the raised buttons. Centralised so every 3-D pad in the
    ''' popups reads as the same material.
    ''' </summary>
    Friend NotInheritable Class Button3DPainter

        ''' <summary>
        ''' Depth in pixels of the bottom-right edge of a pad.
        ''' </summary>
        Public Const Depth As Integer = 3

        ''' <summary>
        ''' Shared members only; never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Paints a raised 3-D square pad at <paramref name="bounds"/> and
        ''' returns the inner face rectangle (i.e. the area callers should
        ''' use for their icon/text). When <paramref name="pressed"/> is
        ''' true the face is pushed down by two pixels so it visibly
        ''' indents.
        ''' </summary>
        Public Shared Function DrawRaised(g As Graphics,
                                          bounds As Rectangle,
                                          baseColor As Color,
                                          pressed As Boolean) As Rectangle

            ' The face keeps the same size when pressed and shifts by off, while the edge shrinks
            ' by off. So face.Right + edge always equals bounds.Right. E.g. 40x40 bounds give a
            ' 37x37 face at (0,0) with a 3 px edge, or at (2,2) with a 1 px edge.
            Dim off As Integer = If(pressed, 2, 0)
            Dim edge As Integer = Depth - off

            Dim face As New Rectangle(bounds.X + off,
                                      bounds.Y + off,
                                      bounds.Width - Depth,
                                      bounds.Height - Depth)

            Dim prevSmoothing = g.SmoothingMode
            ' Aliased drawing keeps the polygon and 1 px lines crisp. The caller's mode is
            ' restored before returning.
            g.SmoothingMode = SmoothingMode.None

            ' Six-point outline of the strip below and to the right of the face, cut diagonally at
            ' both ends.
            Dim bottomRight(5) As Point
            bottomRight(0) = New Point(face.Right, face.Top)
            bottomRight(1) = New Point(face.Right + edge, face.Top + edge)
            bottomRight(2) = New Point(face.Right + edge, face.Bottom + edge)
            bottomRight(3) = New Point(face.Left + edge, face.Bottom + edge)
            bottomRight(4) = New Point(face.Left, face.Bottom)
            bottomRight(5) = New Point(face.Right, face.Bottom)

            Dim shadowBottom = Shade(baseColor, -0.55F)
            Using shadowBrush As New SolidBrush(shadowBottom)
                g.FillPolygon(shadowBrush, bottomRight)
            End Using

            ' Gradient face, clipped to the face rectangle.
            Dim topColor = Shade(baseColor, If(pressed, -0.12F, 0.35F))
            Dim bottomColor = Shade(baseColor, If(pressed, 0.1F, -0.15F))
            ' The brush rectangle extends one pixel past the face at top and bottom. The face's
            ' first and last rows then take colors from inside the gradient rather than at its
            ' tile boundary.
            Using fb As New LinearGradientBrush(New Rectangle(face.X, face.Y - 1, face.Width, face.Height + 2),
                                                 topColor,
                                                 bottomColor,
                                                 90.0F)
                g.FillRectangle(fb, face)
            End Using

            ' Thin top-left highlight, only 1 px thick.
            Dim highlightAlpha = If(pressed, 60, 190)
            Using hl As New Pen(Color.FromArgb(highlightAlpha, 255, 255, 255))
                g.DrawLine(hl, face.Left + 1, face.Top + 1, face.Right - 2, face.Top + 1)
                g.DrawLine(hl, face.Left + 1, face.Top + 1, face.Left + 1, face.Bottom - 2)
            End Using

            ' Subtle bottom-right AO line so the pad reads as 3-D even
            ' when the face is all highlight.
            Using ao As New Pen(Shade(baseColor, -0.3F))
                g.DrawLine(ao, face.Left + 1, face.Bottom - 2, face.Right - 2, face.Bottom - 2)
                g.DrawLine(ao, face.Right - 2, face.Top + 1, face.Right - 2, face.Bottom - 2)
            End Using

            ' Dark outer ring around the face.
            Using outer As New Pen(Shade(baseColor, -0.65F))
                ' DrawRectangle covers width + 1 pixels, so 1 is subtracted to stay inside the
                ' face.
                g.DrawRectangle(outer, face.X, face.Y, face.Width - 1, face.Height - 1)
            End Using

            g.SmoothingMode = prevSmoothing
            Return face
        End Function

        ''' <summary>Shade a color: positive amount lightens, negative darkens.</summary>
        Public Shared Function Shade(c As Color, amount As Single) As Color
            ' Linear blend toward white (amount >= 0) or black, with the amount clamped to 1. E.g.
            ' R 200 at -0.5 gives 200 - 200 * 0.5 = 100. Alpha is kept, and results stay within
            ' 0..255.
            Dim a = Math.Min(1.0F, Math.Abs(amount))
            Dim tg = If(amount >= 0, 255, 0)
            Return Color.FromArgb(
                c.A,
                CInt(c.R + (tg - c.R) * a),
                CInt(c.G + (tg - c.G) * a),
                CInt(c.B + (tg - c.B) * a))
        End Function

    End Class
End Namespace
