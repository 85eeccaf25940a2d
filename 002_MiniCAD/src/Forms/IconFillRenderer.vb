' Paints tool strips in a flat style: the strip background is filled with the strip's own
' BackColor and no border is drawn. Buttons whose Tag is "StyledBtn" derive hover and pressed
' colours by lightening their own BackColor and get a double outline, while other buttons switch
' to fixed blue-grey tones when pressed, hovered or checked. Overflow and drop-down buttons go
' through the same button-background routine, and text, images and separators are drawn with
' simple centred layouts.
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Namespace MiniCAD.Forms
    Friend Class IconFillRenderer
        Inherits ToolStripRenderer

        ''' <summary>
        ''' Adds the same amount to R, G and B and keeps alpha, clamping each channel at 255; for
        ''' example (200,100,50) lightened by 55 gives (255,155,105). Only the top end is clamped,
        ''' so amount is expected to be non-negative.
        ''' </summary>
        Private Shared Function Lighten(c As Color, amount As Integer) As Color
            Return Color.FromArgb(CInt(c.A), Math.Min(255, CInt(c.R) + amount), Math.Min(255, CInt(c.G) + amount), Math.Min(255, CInt(c.B) + amount))
        End Function

        Protected Overrides Sub OnRenderToolStripBackground(e As ToolStripRenderEventArgs)
            Using b As New SolidBrush(e.ToolStrip.BackColor)
                e.Graphics.FillRectangle(b, e.AffectedBounds)
            End Using
        End Sub

        ''' <summary>
        ''' Left empty so that no border line is drawn around the strip.
        ''' </summary>
        Protected Overrides Sub OnRenderToolStripBorder(e As ToolStripRenderEventArgs)
        End Sub

        Protected Overrides Sub OnRenderButtonBackground(e As ToolStripItemRenderEventArgs)
            Dim tsb = TryCast(e.Item, ToolStripButton)
            ' A Tag that is not a String gives Nothing from TryCast, and Nothing compared to
            ' "StyledBtn" is False in VB, so such items take the unstyled path.
            Dim isStyled = TryCast(e.Item.Tag, String) = "StyledBtn"
            Dim base = e.Item.BackColor

            Dim c As Color
            ' Styled buttons: pressed lightens the base by 55, hover by 28, otherwise the base
            ' colour; the Checked state is not consulted on this path.
            If isStyled Then
                If e.Item.Pressed Then
                    c = Lighten(base, 55)
                ElseIf e.Item.Selected Then
                    c = Lighten(base, 28)
                Else
                    c = base
                End If
            Else
                ' Unstyled priority is pressed, then hover, then checked. Checked only counts for
                ' ToolStripButton, because tsb is Nothing for other item types.
                If e.Item.Pressed Then
                    c = Color.FromArgb(100, 120, 160)
                ElseIf e.Item.Selected Then
                    c = Color.FromArgb(75, 90, 120)
                ElseIf tsb IsNot Nothing AndAlso tsb.Checked Then
                    c = Color.FromArgb(55, 85, 135)
                Else
                    c = base
                End If
            End If

            Using b As New SolidBrush(c)
                e.Graphics.FillRectangle(b, New Rectangle(0, 0, e.Item.Width, e.Item.Height))
            End Using

            If isStyled Then
                ' Width-1 and Height-1 keep the right and bottom edges of the 1-pixel outline
                ' inside the item; the inner frame is inset by 3 on each side. For example, a
                ' 24x24 item gets the outer frame (0,0,23,23) and the inner frame (3,3,17,17).
                Dim rOuter = New Rectangle(0, 0, e.Item.Width - 1, e.Item.Height - 1)
                Dim rInner = New Rectangle(3, 3, e.Item.Width - 7, e.Item.Height - 7)
                Using pen As New Pen(Color.FromArgb(150, 150, 165), 1.0F)
                    e.Graphics.DrawRectangle(pen, rOuter)
                End Using
                Using pen2 As New Pen(Color.FromArgb(95, 95, 110), 1.0F)
                    e.Graphics.DrawRectangle(pen2, rInner)
                End Using
            End If
        End Sub

        Protected Overrides Sub OnRenderItemImage(e As ToolStripItemImageRenderEventArgs)
            If e.Image Is Nothing Then Return
            ' Bicubic interpolation smooths the image when ImageRectangle differs from the image's
            ' own size.
            e.Graphics.InterpolationMode = InterpolationMode.HighQualityBicubic
            e.Graphics.DrawImage(e.Image, e.ImageRectangle)
        End Sub

        Protected Overrides Sub OnRenderItemText(e As ToolStripItemTextRenderEventArgs)
            ' Text is centred both ways on a single line inside TextRectangle, so the item's own
            ' TextAlign is not used here.
            TextRenderer.DrawText(
                e.Graphics, e.Text, e.TextFont, e.TextRectangle, e.TextColor,
                TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine)
        End Sub

        Protected Overrides Sub OnRenderSeparator(e As ToolStripSeparatorRenderEventArgs)
            ' Integer halving picks the centre column, and the line is inset 5 px top and bottom;
            ' for example, a 25 px high item gets a line from y=5 to y=20.
            Dim x = e.Item.Width \ 2
            Using p As New Pen(Color.FromArgb(80, 90, 110), 1.0F)
                e.Graphics.DrawLine(p, x, 5, x, e.Item.Height - 5)
            End Using
        End Sub

        Protected Overrides Sub OnRenderLabelBackground(e As ToolStripItemRenderEventArgs)
            ' Labels are filled with the strip's colour rather than their own, so they blend into
            ' the strip.
            Using b As New SolidBrush(e.ToolStrip.BackColor)
                e.Graphics.FillRectangle(b, New Rectangle(0, 0, e.Item.Width, e.Item.Height))
            End Using
        End Sub

        Protected Overrides Sub OnRenderOverflowButtonBackground(e As ToolStripItemRenderEventArgs)
            ' The normal button background is drawn first, then a small downward triangle 6 px
            ' wide is drawn over it. For example, a 16x20 item gives cx=8 and cy=10, so the points
            ' are (5,9), (11,9) and (8,12).
            OnRenderButtonBackground(e)
            Dim cx = e.Item.Width \ 2 : Dim cy = e.Item.Height \ 2
            Dim tri = New Point() {
                New Point(cx - 3, cy - 1), New Point(cx + 3, cy - 1), New Point(cx, cy + 2)
            }
            Using b As New SolidBrush(Color.LightGray)
                e.Graphics.FillPolygon(b, tri)
            End Using
        End Sub

        Protected Overrides Sub OnRenderDropDownButtonBackground(e As ToolStripItemRenderEventArgs)
            ' Drop-down buttons use the same path, so StyledBtn tagging and the hover and pressed
            ' colours apply to them too.
            OnRenderButtonBackground(e)
        End Sub

    End Class

End Namespace
