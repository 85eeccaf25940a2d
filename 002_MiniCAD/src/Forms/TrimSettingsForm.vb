Option Strict Off

Imports System.Windows.Forms
Imports System.Drawing

Namespace MiniCAD.Forms

    ''' <summary>
    ''' Floating settings form for the Trim tool, same pattern as
    ''' <see cref="MirrorSettingsForm"/>: non-activating window, the user picks
    ''' the operation (trim or extend) and the quick mode.
    ''' </summary>
    Friend Class TrimSettingsForm
        Inherits Form

        ' Sticky choices across tool invocations (per run).
        Private Shared _lastExtend As Boolean
        ''' <summary>
        ''' Quick mode starts checked the first time the form opens in a run. The operation starts
        ''' at Trim because _lastExtend defaults to False.
        ''' </summary>
        Private Shared _lastQuick As Boolean = True
        ''' <summary>
        ''' Nothing until the form first closes. After that, ShowNear reopens the form where it was
        ''' left.
        ''' </summary>
        Private Shared _lastLocation As Nullable(Of Point)

        Private ReadOnly _cboOperation As New ComboBox()
        Private ReadOnly _chkQuick As New CheckBox()
        Private ReadOnly _lblHint As New Label()
        ''' <summary>
        ''' Set only by CloseFromCommand. It tells OnFormClosing that the close should go through
        ''' rather than being treated as a user cancel.
        ''' </summary>
        Private _closingFromCommand As Boolean

        Private Shared ReadOnly Back As Color = Color.FromArgb(45, 45, 58)
        Private Shared ReadOnly Fore As Color = Color.FromArgb(230, 230, 240)

        Public Event SettingsChanged As EventHandler
        ''' <summary>
        ''' Raised on Escape and when the user closes the window. The form stays open in both cases,
        ''' so the handler decides what happens next.
        ''' </summary>
        Public Event CancelRequested As EventHandler

        Public Sub New()
            Text = Localization.Loc.T("TrimSettings_Title")
            FormBorderStyle = FormBorderStyle.FixedToolWindow
            ShowInTaskbar = False
            StartPosition = FormStartPosition.Manual
            ' KeyPreview lets OnKeyDown see Escape even while the combo box or the check box has
            ' focus.
            KeyPreview = True
            BackColor = Back
            ForeColor = Fore
            Font = New Font("Segoe UI", 9)
            ClientSize = New Size(270, 112)

            Controls.Add(New Label() With {
                    .Text = Localization.Loc.T("TrimSettings_Operation"),
                    .AutoSize = True,
                    .Location = New Point(10, 13),
                    .ForeColor = Fore
                })

            _cboOperation.DropDownStyle = ComboBoxStyle.DropDownList
            ' Item order matters: index 0 is Trim and index 1 is Extend, and both IsExtend and the
            ' restore in the constructor rely on this.
            _cboOperation.Items.AddRange(New Object() {
                Localization.Loc.T("TrimSettings_Op_Trim"),
                Localization.Loc.T("TrimSettings_Op_Extend")
            })
            _cboOperation.SetBounds(100, 10, 160, 23)
            Controls.Add(_cboOperation)

            _chkQuick.Text = Localization.Loc.T("TrimSettings_Quick")
            _chkQuick.ForeColor = Fore
            _chkQuick.AutoSize = True
            _chkQuick.Location = New Point(10, 44)
            Controls.Add(_chkQuick)

            _lblHint.SetBounds(10, 70, 250, 34)
            _lblHint.ForeColor = Color.FromArgb(160, 200, 160)
            _lblHint.Font = New Font("Segoe UI", 8, FontStyle.Italic)
            Controls.Add(_lblHint)

            ' The saved choices are restored before the handlers are attached, so setting these
            ' starting values raises no SettingsChanged.
            _cboOperation.SelectedIndex = If(_lastExtend, 1, 0)
            _chkQuick.Checked = _lastQuick

            AddHandler _cboOperation.SelectedIndexChanged, Sub(s, e) OnChanged()
            AddHandler _chkQuick.CheckedChanged, Sub(s, e) OnChanged()
        End Sub

        ''' <summary>
        ''' The window appears without taking focus from the window that was active.
        ''' </summary>
        Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property IsExtend As Boolean
            Get
                ' Only index 1 counts as Extend; any other index reads as Trim.
                Return _cboOperation.SelectedIndex = 1
            End Get
        End Property

        Public ReadOnly Property IsQuick As Boolean
            Get
                Return _chkQuick.Checked
            End Get
        End Property

        ''' <summary>Sets the quick mode without raising SettingsChanged.</summary>
        Public Sub SetQuick(value As Boolean)
            ' While Tag is not Nothing, OnChanged returns early. The CheckedChanged raised by this
            ' assignment therefore neither raises SettingsChanged nor updates _lastQuick.
            _chkQuick.Tag = True
            _chkQuick.Checked = value
            _chkQuick.Tag = Nothing
        End Sub

        Public Sub SetHint(text As String)
            _lblHint.Text = text
        End Sub

        Private Sub OnChanged()
            If _chkQuick.Tag IsNot Nothing Then Return
            ' The choices are kept in shared fields, so the next form opened in this run starts
            ' with them.
            _lastExtend = IsExtend
            _lastQuick = IsQuick
            RaiseEvent SettingsChanged(Me, EventArgs.Empty)
        End Sub

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            MyBase.OnKeyDown(e)
            If e.KeyCode = Keys.Escape Then
                e.Handled = True
                RaiseEvent CancelRequested(Me, EventArgs.Empty)
            End If
        End Sub

        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            ' The position is saved on every close attempt, including a user close that is
            ' cancelled below.
            _lastLocation = Location
            ' A user close that did not come from CloseFromCommand is cancelled and turned into
            ' CancelRequested, the same event Escape raises. BeginInvoke posts the event so it
            ' runs after this closing handler has returned. Closes for other reasons go through
            ' normally.
            If e.CloseReason = CloseReason.UserClosing AndAlso Not _closingFromCommand Then
                e.Cancel = True
                BeginInvoke(New Action(Sub() RaiseEvent CancelRequested(Me, EventArgs.Empty)))
            Else
                MyBase.OnFormClosing(e)
            End If
        End Sub

        Public Sub CloseFromCommand()
            ' The flag must be set before Close so OnFormClosing lets this close complete.
            _closingFromCommand = True
            Close()
        End Sub

        Public Sub ShowNear(owner As Form, canvas As Control)
            ' On the first show in a run, the form goes 12 px in from the canvas's top-left
            ' corner, in screen coordinates. Later shows reuse the position saved when the form
            ' last closed.
            Location = If(_lastLocation, canvas.PointToScreen(New Point(12, 12)))
            Show(owner)
        End Sub

    End Class
End Namespace
