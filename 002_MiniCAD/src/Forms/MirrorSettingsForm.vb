Option Strict Off

Imports System.Windows.Forms
Imports System.Drawing

Namespace MiniCAD.Forms

    ''' <summary>
    ''' Floating settings form for the Mirror tool, same pattern as
    ''' <see cref="ArcSettingsForm"/>: non-activating window
    ''' (<c>ShowWithoutActivation = True</c>) so the flyout never
    ''' steals keyboard focus from the canvas. The user picks the
    ''' mirror axis and whether to keep a copy of the original.
    ''' </summary>
    Friend Class MirrorSettingsForm
        Inherits Form

        ''' <summary>
        ''' Values must match the order of the combo items, because SelectedIndex is cast to and
        ''' from this enum.
        ''' </summary>
        Public Enum MirrorAxis
            ExistingLine = 0
            TwoPoints = 1
            Horizontal = 2
            Vertical = 3
        End Enum

        ' Sticky defaults across tool invocations: the last axis and
        ' copy-flag choice the user made, and the last form position.
        ' Remembered at session scope (per-run).
        Private Shared _lastAxis As MirrorAxis = MirrorAxis.ExistingLine
        ''' <summary>
        ''' The copy option starts checked on the first use in a run.
        ''' </summary>
        Private Shared _lastCopy As Boolean = True
        ''' <summary>
        ''' Nothing until the first form closes, then reused by every later instance.
        ''' </summary>
        Private Shared _lastLocation As Nullable(Of Point)

        Private ReadOnly _cboAxis As New ComboBox()
        Private ReadOnly _chkCopy As New CheckBox()
        Private ReadOnly _lblHint As New Label()
        Private _closingFromCommand As Boolean

        Private Shared ReadOnly Back As Color = Color.FromArgb(45, 45, 58)
        Private Shared ReadOnly Fore As Color = Color.FromArgb(230, 230, 240)

        Public Event SettingsChanged As EventHandler
        Public Event CancelRequested As EventHandler

        Public Sub New()
            Text = Localization.Loc.T("MirrorSettings_Title")
            FormBorderStyle = FormBorderStyle.FixedToolWindow
            ShowInTaskbar = False
            StartPosition = FormStartPosition.Manual
            ' KeyPreview lets Escape reach OnKeyDown while the combo or check box has focus.
            KeyPreview = True
            BackColor = Back
            ForeColor = Fore
            Font = New Font("Segoe UI", 9)
            ClientSize = New Size(270, 112)

            Controls.Add(New Label() With {
                    .Text = Localization.Loc.T("MirrorSettings_About"),
                    .AutoSize = True,
                    .Location = New Point(10, 13),
                    .ForeColor = Fore
                })

            _cboAxis.DropDownStyle = ComboBoxStyle.DropDownList
            _cboAxis.Items.AddRange(New Object() {
                Localization.Loc.T("MirrorSettings_Axis_Existing"),
                Localization.Loc.T("MirrorSettings_Axis_TwoPoints"),
                Localization.Loc.T("MirrorSettings_Axis_Horizontal"),
                Localization.Loc.T("MirrorSettings_Axis_Vertical")
            })
            _cboAxis.SetBounds(100, 10, 160, 23)
            ' Dropdown overflow: the list is anchored to the combo
            ' rect by default, which clips any label text wider than
            ' the closed field. Widening the dropdown lets the longer
            ' item strings read fully.
            _cboAxis.DropDownWidth = 200
            Controls.Add(_cboAxis)

            _chkCopy.Text = Localization.Loc.T("MirrorSettings_Copy")
            _chkCopy.ForeColor = Fore
            _chkCopy.AutoSize = True
            _chkCopy.Location = New Point(10, 44)
            Controls.Add(_chkCopy)

            _lblHint.SetBounds(10, 70, 250, 34)
            _lblHint.ForeColor = Color.FromArgb(160, 200, 160)
            _lblHint.Font = New Font("Segoe UI", 8, FontStyle.Italic)
            Controls.Add(_lblHint)

            ' Restored before the handlers are attached, so the initial values raise no
            ' SettingsChanged.
            _cboAxis.SelectedIndex = CInt(_lastAxis)
            _chkCopy.Checked = _lastCopy

            AddHandler _cboAxis.SelectedIndexChanged, Sub(s, e) OnChanged()
            ' Both controls share one handler, so any change re-saves both sticky values together.
            AddHandler _chkCopy.CheckedChanged, Sub(s, e) OnChanged()
        End Sub

        Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property Axis As MirrorAxis
            Get
                ' An index of -1 (no selection) reads as ExistingLine.
                Return CType(Math.Max(0, _cboAxis.SelectedIndex), MirrorAxis)
            End Get
        End Property

        Public ReadOnly Property CopyEnabled As Boolean
            Get
                Return _chkCopy.Checked
            End Get
        End Property

        Public Sub SetHint(text As String)
            _lblHint.Text = text
        End Sub

        Private Sub OnChanged()
            _lastAxis = Axis
            _lastCopy = CopyEnabled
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
            _lastLocation = Location
            ' The title-bar close is cancelled and reported as CancelRequested after FormClosing
            ' returns. The form stays open until CloseFromCommand or a non-user close reason.
            If e.CloseReason = CloseReason.UserClosing AndAlso Not _closingFromCommand Then
                e.Cancel = True
                BeginInvoke(New Action(Sub() RaiseEvent CancelRequested(Me, EventArgs.Empty)))
            Else
                MyBase.OnFormClosing(e)
            End If
        End Sub

        Public Sub CloseFromCommand()
            ' Never reset, since the form is closed right after.
            _closingFromCommand = True
            Close()
        End Sub

        Public Sub ShowNear(owner As Form, canvas As Control)
            ' Reopens at the last closed position. Otherwise the form is placed 12 px in from the
            ' canvas's top-left corner, in screen coordinates.
            Location = If(_lastLocation, canvas.PointToScreen(New Point(12, 12)))
            Show(owner)
        End Sub

    End Class
End Namespace
