' A hand-painted row for a flyout list. From left to right it draws a check box inside a fixed
' band, a raised icon chip made by Button3DPainter with a glyph from MainForm.DrawEntityIcon, and
' a one-line caption. The background switches to HighlightColor while the mouse is over the row. A
' left press inside the band toggles the check and sets a flag that swallows the Click that
' follows. A left press elsewhere marks the row as pressed, which draws the chip indented until
' the button is released.
Option Strict Off

Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace MiniCAD.Forms

    ''' <summary>
    ''' A selectable row inside a floating flyout list. Draws a check
    ''' box in a narrow leading band, then a raised 3-D icon chip built
    ''' from the same <see cref="Button3DPainter"/> the standalone pads
    ''' use, then the caption. Clicks on the check box toggle it and
    ''' raise <see cref="CheckedChanged"/> without raising the row's
    ''' Click event.
    ''' </summary>
    Friend Class FlyoutListItem
        Inherits Panel

        ''' <summary> Gap between the icon chip and the caption text. </summary>
        Public Const TextGap As Integer = 8

        ''' <summary> Leading checkbox band inside the row. </summary>
        Public Const CheckBoxArea As Integer = 22

        Private _checked As Boolean
        ''' <summary>
        ''' Set by a left press in the check band and cleared by the next OnClick, so toggling the
        ''' box is not also reported as a row click.
        ''' </summary>
        Private _suppressClick As Boolean
        ''' <summary>
        ''' Passed to DrawRaised as its pressed flag, which moves the chip face down and right by 2
        ''' px.
        ''' </summary>
        Private _pressed As Boolean

        Public Event CheckedChanged As EventHandler

        Public Property Checked As Boolean
            Get
                Return _checked
            End Get
            Set(v As Boolean)
                ' Repaints only when the value really changes.
                If v <> _checked Then
                    _checked = v
                    Invalidate()
                End If
            End Set
        End Property

        Public Sub ToggleChecked()
            ' The value always flips here, so CheckedChanged is raised every time, even though the
            ' setter only repaints on a change.
            Checked = Not _checked
            RaiseEvent CheckedChanged(Me, EventArgs.Empty)
        End Sub

        Private Function CheckBoxBounds() As Rectangle
            Dim sz = New Size(13, 13)
            ' Centres the 13-px box in the 22-px band: (22 - 13) \ 2 = 4 across, and for a row 40
            ' px high (40 - 13) \ 2 = 13 down.
            Return New Rectangle((CheckBoxArea - sz.Width) \ 2,
                                 (Height - sz.Height) \ 2,
                                 sz.Width,
                                 sz.Height)
        End Function

        ''' <summary>
        ''' Returns True if the given point (row-local client coords)
        ''' lands in the leading check-box band.
        ''' </summary>
        Public Function IsInCheckBox(pt As Point) As Boolean
            ' The hit area is the whole band across the full row height, which is larger than the
            ' drawn 13x13 box.
            Return pt.X >= 0 AndAlso pt.X < CheckBoxArea AndAlso
               pt.Y >= 0 AndAlso pt.Y < Height
        End Function

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            ' Cleared on every press, so a flag left over from a press that produced no Click
            ' cannot swallow a later click.
            _suppressClick = False
            If e.Button = System.Windows.Forms.MouseButtons.Left AndAlso IsInCheckBox(e.Location) Then
                _suppressClick = True
                ' Toggling happens before MyBase.OnMouseDown, so MouseDown subscribers already see
                ' the new Checked value.
                ToggleChecked()
            ElseIf e.Button = System.Windows.Forms.MouseButtons.Left Then
                _pressed = True
                Invalidate()
            End If
            MyBase.OnMouseDown(e)
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            If _pressed Then
                _pressed = False
                Invalidate()
            End If
            MyBase.OnMouseUp(e)
        End Sub

        Protected Overrides Sub OnClick(e As EventArgs)
            If _suppressClick Then
                _suppressClick = False
                Return
            End If
            MyBase.OnClick(e)
        End Sub

        ''' <summary>
        ''' These auto-properties do not call Invalidate when set, so changes made after the row is
        ''' shown appear only at the next repaint.
        ''' </summary>
        Public Property IconKey As String = ""
        Public Property Caption As String = ""
        Public Property ItemAction As System.Action
        ''' <summary>
        ''' OnPaint limits the chip side to the row height.
        ''' </summary>
        Public Property IconSize As Integer = 38

        ''' <summary>
        ''' IconBackColor is the base colour of the chip, and HighlightColor replaces BackColor
        ''' while the row is highlighted.
        ''' </summary>
        Public Property IconBackColor As Color = Color.FromArgb(87, 141, 199)
        Public Property OuterBorderColor As Color = Color.FromArgb(220, 235, 250)
        Public Property InnerBorderColor As Color = Color.FromArgb(20, 55, 95)
        Public Property HighlightColor As Color = Color.FromArgb(70, 70, 100)

        Private _highlighted As Boolean

        Public Property Highlighted As Boolean
            Get
                Return _highlighted
            End Get
            Set(v As Boolean)
                If v <> _highlighted Then
                    _highlighted = v
                    Invalidate()
                End If
            End Set
        End Property

        Public Sub New()
            Cursor = Cursors.Hand
            ' ResizeRedraw is needed because the check-box position depends on Height and the
            ' caption width depends on Width.
            SetStyle(ControlStyles.AllPaintingInWmPaint Or
                     ControlStyles.OptimizedDoubleBuffer Or
                     ControlStyles.UserPaint Or
                     ControlStyles.ResizeRedraw, True)
        End Sub

        Protected Overrides Sub OnMouseEnter(e As EventArgs)
            Highlighted = True
            MyBase.OnMouseEnter(e)
        End Sub

        Protected Overrides Sub OnMouseLeave(e As EventArgs)
            Highlighted = False
            MyBase.OnMouseLeave(e)
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim g = e.Graphics
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

            g.Clear(If(_highlighted, HighlightColor, BackColor))

            Dim cbBounds = CheckBoxBounds()
            CheckBoxRenderer.DrawCheckBox(g,
                                          cbBounds.Location,
                                          CType(If(_checked,
                                                   System.Windows.Forms.VisualStyles.CheckBoxState.CheckedNormal,
                                                   System.Windows.Forms.VisualStyles.CheckBoxState.UncheckedNormal),
                                                   System.Windows.Forms.VisualStyles.CheckBoxState))

            ' The chip is a square; with IconSize 38 and a row 30 px high, the side becomes 30.
            Dim iconSz = Math.Min(IconSize, Height)
            Dim chipX = CheckBoxArea
            Dim iconRect = New Rectangle(chipX, 0, iconSz, iconSz)

            ' The face returned is the chip minus Depth (3 px), shifted by 2 px when pressed, so
            ' the glyph drawn inside it moves with the press.
            Dim face = Button3DPainter.DrawRaised(g,
                                                  iconRect,
                                                  IconBackColor,
                                                  _pressed)

            ' Draw the entity glyph scaled to the chip face.
            If Not String.IsNullOrEmpty(IconKey) Then
                ' Leaves a 4-px margin on each side. A 38-px chip gives a face 35 wide, so side =
                ' 27 and scale = 27 / 40 = 0.675, which fits a 40-unit drawing into the face.
                Dim side = face.Width - 8
                ' Save and Restore undo the translate and scale, so the caption below is drawn in
                ' plain row coordinates.
                Dim state = g.Save()
                g.TranslateTransform(face.X + 4, face.Y + 4)
                Dim scale = side / 40.0F
                g.ScaleTransform(scale, scale)
                MainForm.DrawEntityIcon(g, IconKey, ForeColor)
                g.Restore(state)
            End If

            ' For Width 200 with a 38-px chip, the text starts at 22 + 38 + 8 = 68 and is 200 - 22
            ' - 38 - 8 - 2 = 130 wide; Math.Max keeps the width from going negative on narrow
            ' rows.
            Dim textRect As New Rectangle(chipX + iconSz + TextGap, 0,
                                          Math.Max(0, Width - chipX - iconSz - TextGap - 2), Height)
            TextRenderer.DrawText(g, Caption, Font, textRect, ForeColor,
                                  TextFormatFlags.SingleLine Or
                                  TextFormatFlags.VerticalCenter Or
                                  TextFormatFlags.EndEllipsis)

        End Sub

    End Class
End Namespace
