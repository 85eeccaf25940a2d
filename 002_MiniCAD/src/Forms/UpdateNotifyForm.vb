' Builds a borderless, topmost update prompt for one UpdateInfo, showing its version and release
' notes under a custom draggable title bar, with Later and Update Now buttons. Update Now
' downloads and stages the update on a worker thread, sending status text back through the UI
' thread, then passes the staged path to UpdateApplier.LaunchUpdaterAndExit. While this runs, both
' buttons are disabled and the title-bar close button does nothing. A failure restores the buttons
' so the user can retry.
Option Strict On
Option Explicit On

Imports MiniCAD.Updates

Namespace MiniCAD.Forms
Partial Friend Class UpdateNotifyForm

    Private ReadOnly _info As UpdateInfo

    Private Shared ReadOnly BodyColor As Color = Color.FromArgb(32, 32, 42)
    Private Shared ReadOnly BarColor As Color = Color.FromArgb(202, 202, 240)
    Private Shared ReadOnly BarTextColor As Color = Color.FromArgb(30, 30, 45)
    Private Shared ReadOnly BorderColor As Color = Color.FromArgb(60, 140, 60)
    Private Shared ReadOnly TextColor As Color = Color.FromArgb(225, 225, 235)

    Public Sub New(info As UpdateInfo)
        _info = info
        ' Scaling is turned off so the fixed pixel positions below stay as laid out. The 2 px
        ' padding lets the BorderColor background show as a frame around the docked panels.
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        FormBorderStyle = Windows.Forms.FormBorderStyle.None
        StartPosition = FormStartPosition.CenterScreen
        TopMost = True
        BackColor = BorderColor
        Padding = New Padding(2)
        ' The padding leaves 436x336 of the 440x340 client area. The 40 px top bar takes the top,
        ' and the body gets 436x296, which fits the buttons that end at x 424 and y 286.
        ClientSize = New Size(440, 340)

        Dim bodyPanel As New Panel With {.Dock = DockStyle.Fill, .BackColor = BodyColor}

        Dim lblHeader As New Label With {.Text = Localization.Loc.T("UpdateNotifyForm_Header", info.Version), .Font = New Font("Segoe UI", 11, FontStyle.Bold), .ForeColor = TextColor, .AutoSize = True, .Location = New Point(16, 16)}
        bodyPanel.Controls.Add(lblHeader)

        ' Release notes that are blank or contain only whitespace fall back to a localized
        ' placeholder instead of an empty box.
        Dim txtNotes As String = If(String.IsNullOrWhiteSpace(info.ReleaseNotes), Localization.Loc.T("UpdateNotifyForm_NoNotes"), info.ReleaseNotes)
        Dim txtNotesBox As New TextBox With {.Text = txtNotes, .Multiline = True, .ReadOnly = True, .TabStop = False, .BorderStyle = BorderStyle.None, .ScrollBars = ScrollBars.Vertical, .BackColor = BodyColor, .ForeColor = TextColor, .Font = New Font("Segoe UI", 10), .Location = New Point(16, 50), .Size = New Size(408, 168)}
        bodyPanel.Controls.Add(txtNotesBox)

        ' The status label and the progress bar share one position and stay hidden until an update
        ' starts.
        _lblStatus = New Label With {.Text = "", .ForeColor = TextColor, .AutoSize = True, .Location = New Point(16, 226), .Visible = False}
        bodyPanel.Controls.Add(_lblStatus)
        _progress = New ProgressBar With {.Style = ProgressBarStyle.Marquee, .MarqueeAnimationSpeed = 30, .Location = New Point(16, 226), .Size = New Size(408, 18), .Visible = False}
        bodyPanel.Controls.Add(_progress)

        _btnLater = New Button With {.Text = Localization.Loc.T("UpdateNotifyForm_Btn_Later"), .FlatStyle = FlatStyle.Flat, .BackColor = Color.FromArgb(60, 60, 78), .ForeColor = Color.White, .Location = New Point(224, 258), .Width = 98, .Height = 28}
        _btnLater.FlatAppearance.BorderSize = 0
        AddHandler _btnLater.Click, Sub() Close()
        bodyPanel.Controls.Add(_btnLater)

        _btnUpdate = New Button With {.Text = Localization.Loc.T("UpdateNotifyForm_Btn_UpdateNow"), .FlatStyle = FlatStyle.Flat, .BackColor = Color.FromArgb(42, 120, 60), .ForeColor = Color.White, .Location = New Point(328, 258), .Width = 96, .Height = 28}
        _btnUpdate.FlatAppearance.BorderSize = 0
        AddHandler _btnUpdate.Click, AddressOf OnUpdateClick
        bodyPanel.Controls.Add(_btnUpdate)

        ' The body is added before the top bar. Docking lays out the later-added bar first, at the
        ' top, so the Fill panel gets only the area that remains.
        Controls.Add(bodyPanel)
        Controls.Add(BuildTopBar())

        ' Enter triggers Update Now and Escape clicks Later. Neither has any effect while its
        ' button is disabled.
        AcceptButton = _btnUpdate
        CancelButton = _btnLater
    End Sub

    Private Function BuildTopBar() As Panel
        Dim bar As New Panel With {.Dock = DockStyle.Top, .Height = 40, .BackColor = BarColor}
        Dim lblTitle As New Label With {.Text = Localization.Loc.T("UpdateNotifyForm_Title"), .Font = New Font("Segoe UI", 11, FontStyle.Bold), .ForeColor = BarTextColor, .AutoSize = True, .Location = New Point(16, 10), .BackColor = Color.Transparent}
        Dim btnClose As New Button With {.Text = "✕", .FlatStyle = FlatStyle.Flat, .Size = New Size(40, 40), .Dock = DockStyle.Right, .BackColor = BarColor, .ForeColor = BarTextColor, .Font = New Font("Segoe UI", 10), .Cursor = Cursors.Hand}
        btnClose.FlatAppearance.BorderSize = 0
        btnClose.FlatAppearance.MouseOverBackColor = Color.FromArgb(180, 40, 40)
        AddHandler btnClose.MouseEnter, Sub() btnClose.ForeColor = Color.White
        AddHandler btnClose.MouseLeave, Sub() btnClose.ForeColor = BarTextColor
        AddHandler btnClose.Click, Sub() If _btnLater.Enabled Then Close()
        ' The bar and its title label send mouse events to the same handlers, so the window can be
        ' dragged from either one.
        AddHandler bar.MouseDown, AddressOf TopBar_MouseDown
        AddHandler bar.MouseMove, AddressOf TopBar_MouseMove
        AddHandler bar.MouseUp, AddressOf TopBar_MouseUp
        AddHandler lblTitle.MouseDown, AddressOf TopBar_MouseDown
        AddHandler lblTitle.MouseMove, AddressOf TopBar_MouseMove
        AddHandler lblTitle.MouseUp, AddressOf TopBar_MouseUp
        bar.Controls.Add(lblTitle)
        bar.Controls.Add(btnClose)
        Return bar
    End Function

    ''' <summary>
    ''' Drag state example: with the form at (100, 100) and a grab at screen point (150, 115), the
    ''' offset is (50, 15). Moving the pointer to (300, 200) then places the form at (250, 185).
    ''' </summary>
    Private _dragging As Boolean
    Private _dragOffset As Point

    Private Sub TopBar_MouseDown(sender As Object, e As MouseEventArgs)
        If e.Button = Windows.Forms.MouseButtons.Left Then
            _dragging = True
            ' The offset is from the form's origin to the grab point on screen. MouseMove converts
            ' through the same sender.
            Dim grabPos = DirectCast(sender, Control).PointToScreen(e.Location)
            _dragOffset = New Point(grabPos.X - Location.X, grabPos.Y - Location.Y)
        End If
    End Sub

    Private Sub TopBar_MouseMove(sender As Object, e As MouseEventArgs)
        If _dragging Then
            Dim screenPos = DirectCast(sender, Control).PointToScreen(e.Location)
            Location = New Point(screenPos.X - _dragOffset.X, screenPos.Y - _dragOffset.Y)
        End If
    End Sub

    Private Sub TopBar_MouseUp(sender As Object, e As MouseEventArgs)
        _dragging = False
    End Sub

    Private Async Sub OnUpdateClick(sender As Object, e As EventArgs)
        _btnUpdate.Enabled = False
        _btnLater.Enabled = False
        _lblStatus.Visible = True
        _progress.Visible = True

        Try
            ' DownloadAndStage runs on the thread pool. Its status callback uses Invoke so the
            ' label is set on the UI thread, and Await resumes here on the UI thread with the
            ' returned updater path.
            Dim updaterPath As String = Await Task.Run(Function() UpdateApplier.DownloadAndStage(_info, Sub(msg) Invoke(Sub() _lblStatus.Text = msg)))
            _lblStatus.Text = Localization.Loc.T("UpdateNotifyForm_Status_Restarting")
            ' DoEvents lets the restarting message paint before LaunchUpdaterAndExit is called.
            Application.DoEvents()
            UpdateApplier.LaunchUpdaterAndExit(updaterPath)
        Catch ex As Exception
            MessageBox.Show(Localization.Loc.T("UpdateNotifyForm_Msg_Failed", ex.Message), Localization.Loc.T("UpdateNotifyForm_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            _btnUpdate.Enabled = True
            _btnLater.Enabled = True
            _lblStatus.Visible = False
            _progress.Visible = False
        End Try
    End Sub

End Class
End Namespace
