Imports System.Drawing.Drawing2D

Namespace MiniCAD.Forms
Partial Public Class MainForm
    Inherits Form

End Class

#Region "Grouped selection flyouts"

Friend Class PanelGroup
    ''' The square button the user clicks in the main strip. Represents the group.
    Public Property Header As SquareFlyoutButton
    ''' The smaller square buttons that appear in the flyout when Header is clicked.
    Public Property SubButtons As New List(Of SquareFlyoutButton)()
    ''' Title of the group.
    Public Property Title As String
    ''' The horizontal icon-picker strip shown when Header is hovered/clicked.
    Public Property Flyout As HoverFlyout

End Class

''' A horizontal icon-picker flyout attached below a grouped drawing button. A thin wrapper around a Panel;
''' the caller adds the panel to a parent and decides where it sits.
Friend Class HoverFlyout
    Private ReadOnly _panel As Panel
    Private ReadOnly _animTimer As Timer
    Private ReadOnly _hideTimer As Timer
    Private _closing As Boolean
    Public Property TargetHeight As Integer

    ''' <summary>
    ''' The underlying flyout panel -- add it to whatever parent the caller wants (form or panel group).
    ''' </summary>
    Public ReadOnly Property Panel As Panel
        Get
            Return _panel
        End Get
    End Property


    Public Sub New(width As Integer, backColor As Color)
        _panel = New Panel() With {
            .Width = width,
            .Height = 0,
            .BackColor = backColor,
            .Visible = False
        }

        ' Tick interval for both open and close animation steps.
        _animTimer = New Timer() With {
            .Interval = 12
        }
        AddHandler _animTimer.Tick, AddressOf OnAnimTick

        _hideTimer = New Timer() With {
            .Interval = 220
        }
        AddHandler _hideTimer.Tick, AddressOf OnHideTimerTick
    End Sub

    ''' <summary>
    ''' Cancel any pending hide. Called when the cursor enters the flyout panel.
    ''' </summary>
    Public Sub CancelHide()
        _hideTimer.Stop()
    End Sub

    ''' <summary>
    ''' Arm the auto-hide grace period. Called when the cursor leaves an originating parent.
    ''' </summary>
    Public Sub ArmHide()
        ' Restarting resets the 220 ms grace period, so each leave starts a full countdown.
        _hideTimer.Stop()
        _hideTimer.Start()
    End Sub

    ''' <summary>
    ''' Stop first so the hide fires only once per ArmHide, not every 220 ms.
    ''' </summary>
    Private Sub OnHideTimerTick(sender As Object, e As EventArgs)
        _hideTimer.Stop()
        Close()
    End Sub

    ''' <summary>
    ''' Open the flyout panel at the given top-left position (client coordinates of its parent).
    ''' </summary>
    Public Sub Open(x As Integer, y As Integer)
        _hideTimer.Stop()
        _panel.Location = New Point(x, y)

        ' Height is reset only when hidden, so reopening mid-collapse grows from the current
        ' height.
        If Not _panel.Visible Then
            _panel.Height = 0
        End If

        _panel.Visible = True
        _panel.BringToFront()

        ' Clearing this makes the running animation switch from collapsing to expanding.
        _closing = False
        _animTimer.Start()
        _panel.Invalidate(True)
    End Sub

    ''' <summary>
    ''' Collapse the flyout panel vertically and hide it.
    ''' </summary>
    Public Sub Close()
        ' When already hidden, no animation starts and the hide timer is left alone.
        If Not _panel.Visible Then
            Return
        End If
        _hideTimer.Stop()
        _closing = True
        _animTimer.Start()
    End Sub

    Private Sub OnAnimTick(sender As Object, e As EventArgs)
        If _closing Then
            ' The panel shrinks 45 px per 12 ms tick; from 120 it goes 75, 30, 0 and is then
            ' hidden.
            Dim nh As Integer = Math.Max(0, _panel.Height - 45)
            _panel.Height = nh

            If nh = 0 Then
                _animTimer.Stop()
                _panel.Visible = False
            End If
        Else
            ' The panel grows 45 px per tick, capped at TargetHeight; for 120 it goes 45, 90, 120.
            Dim nh As Integer = Math.Min(TargetHeight, _panel.Height + 45)
            _panel.Height = nh
            _panel.Invalidate(True)

            If nh >= TargetHeight Then
                _animTimer.Stop()
            End If
        End If
    End Sub

End Class

Friend Class SquareFlyoutButton
    Inherits Panel
    Public Property OuterBorderColor As Color = Color.FromArgb(235, 215, 250)
    Public Property InnerBorderColor As Color = Color.FromArgb(90, 20, 130)
    Public Property IconKey As String = ""
    Public Property IconImage As Image = Nothing
    Public Property Caption As String = ""

    Public Sub New()
        Me.Cursor = Cursors.Hand
        ' UserPaint with double buffering stops flicker, and ResizeRedraw repaints the whole
        ' button on resize.
        Me.SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.Clear(Me.BackColor)
        ' Width - 1 keeps the right and bottom edges inside, since DrawRectangle covers Width + 1
        ' pixels.
        Dim outerRect As New Rectangle(0, 0, Me.Width - 1, Me.Height - 1)
        ' Inset 3 px on every side, leaving a gap between the two borders.
        Dim innerRect As New Rectangle(3, 3, Me.Width - 7, Me.Height - 7)
        Dim captionHeight As Integer
        Dim iconArea As RectangleF
        Using outerPen As New Pen(OuterBorderColor, 1.0F)
            g.DrawRectangle(outerPen, outerRect)
        End Using
        Using innerPen As New Pen(InnerBorderColor, 1.0F)
            g.DrawRectangle(innerPen, innerRect)
        End Using
        ' The caption takes 36% of the height; a 50 px button gives 18 px.
        captionHeight = If(String.IsNullOrEmpty(Caption), 0, CInt(Me.Height * 0.36))
        iconArea = New RectangleF(5.0F, 4.0F, CSng(Me.Width - 10), CSng(Me.Height - 8 - captionHeight))
        ' An image always takes precedence over IconKey.
        If IconImage IsNot Nothing Then
            Dim side As Single = Math.Min(iconArea.Width, iconArea.Height)
            Dim dest As New RectangleF(iconArea.X + (iconArea.Width - side) / 2.0F, iconArea.Y + (iconArea.Height - side) / 2.0F, side, side)
            g.DrawImage(IconImage, dest.X, dest.Y, dest.Width, dest.Height)
        ElseIf Not String.IsNullOrEmpty(IconKey) Then
            ' The saved state is restored after drawing, so the icon transform does not affect the
            ' caption.
            Dim state As GraphicsState = g.Save()
            Dim side As Single = Math.Min(iconArea.Width, iconArea.Height)
            g.TranslateTransform(iconArea.X + (iconArea.Width - side) / 2.0F, iconArea.Y + (iconArea.Height - side) / 2.0F)
            ' Vector icons are drawn in a 40x40 unit space; a side of 32 gives scale 0.8.
            g.ScaleTransform(side / 40.0F, side / 40.0F)
            MainForm.DrawEntityIcon(g, IconKey, Me.ForeColor)
            g.Restore(state)
        End If
        If Not String.IsNullOrEmpty(Caption) Then
            ' The caption sits 2 px above the bottom, inside the inner border.
            Dim captionRect As New Rectangle(1, Me.Height - captionHeight - 2, Me.Width - 2, captionHeight)
            Dim flags As TextFormatFlags = TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak Or TextFormatFlags.NoPadding
            TextRenderer.DrawText(g, Caption, Me.Font, captionRect, Me.ForeColor, flags)
        End If
    End Sub

End Class

Friend Class SubBtnDef
    Public Property Name As String
    Public Property IconKey As String
    Public Property Caption As String
    Public Property Action As Action

    Public Sub New(n As String, ik As String, cap As String, a As Action)
        Name = n
        IconKey = ik
        Caption = cap
        Action = a
    End Sub

End Class

#End Region

End Namespace
