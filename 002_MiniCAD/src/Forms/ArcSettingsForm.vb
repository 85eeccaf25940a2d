' A tool window that lets the user pick how arcs are drawn and shows a hint line. Picking a
' different entry in the dropdown stores it as the session default and raises SettingsChanged.
' Pressing Escape, or closing the window from its title bar, raises CancelRequested instead of
' closing the window, so the listener decides what happens. CloseFromCommand is the way to close
' it from code past that cancel. Each close attempt saves the window's position, and the next
' ShowNear reuses it.
Option Strict Off

Imports System.Windows.Forms
Imports System.Drawing

Namespace MiniCAD.Forms

    ''' <summary>
    ''' Floating settings form anchored near the viewport while the Arc
    ''' tool is active. Shown with <c>ShowWithoutActivation = True</c>
    ''' so the flyout does not steal keyboard focus from the canvas.
    ''' </summary>
    Friend Class ArcSettingsForm
        Inherits Form

        ''' <summary>
        ''' The values follow the order of the combo items, so CInt and CType convert directly
        ''' between SelectedIndex and the enum.
        ''' </summary>
        Public Enum ArcMethod
            Center = 0
            Edge = 1
            Diameter = 2
        End Enum

        ' Session-sticky defaults: the last picked method and the last
        ' position of the form.
        Private Shared _lastMethod As ArcMethod = ArcMethod.Center
        ''' <summary>
        ''' Stays Nothing until the first close attempt; until then ShowNear falls back to a spot
        ''' relative to the canvas.
        ''' </summary>
        Private Shared _lastLocation As Nullable(Of Point)

        Private ReadOnly _cboMethod As New ComboBox()
        Private ReadOnly _lblHint As New Label()
        ''' <summary>
        ''' Set only by CloseFromCommand, so OnFormClosing can tell that close apart from the user
        ''' closing the window from its title bar.
        ''' </summary>
        Private _closingFromCommand As Boolean

        Private Shared ReadOnly Back As Color = Color.FromArgb(45, 45, 58)
        Private Shared ReadOnly Fore As Color = Color.FromArgb(230, 230, 240)

        Public Event SettingsChanged As EventHandler
        Public Event CancelRequested As EventHandler

        Public Sub New()
            Text = Localization.Loc.T("ArcSettings_Title")
            FormBorderStyle = FormBorderStyle.FixedToolWindow
            ShowInTaskbar = False
            StartPosition = FormStartPosition.Manual
            ' KeyPreview sends keys to the form's OnKeyDown first, so Escape is caught even while
            ' the combo has focus.
            KeyPreview = True
            BackColor = Back
            ForeColor = Fore
            Font = New Font("Segoe UI", 9)
            ClientSize = New Size(270, 84)

            Controls.Add(New Label() With {
                    .Text = Localization.Loc.T("ArcSettings_Method"),
                    .AutoSize = True,
                    .Location = New Point(10, 13),
                    .ForeColor = Fore
                })

            _cboMethod.DropDownStyle = ComboBoxStyle.DropDownList
            _cboMethod.Items.AddRange(New Object() {
                Localization.Loc.T("ArcSettings_Method_Center"),
                Localization.Loc.T("ArcSettings_Method_Edge"),
                Localization.Loc.T("ArcSettings_Method_Diameter")
            })
            _cboMethod.SetBounds(100, 10, 160, 23)
            Controls.Add(_cboMethod)

            _lblHint.SetBounds(10, 42, 250, 34)
            _lblHint.ForeColor = Color.FromArgb(160, 200, 160)
            _lblHint.Font = New Font("Segoe UI", 8, FontStyle.Italic)
            Controls.Add(_lblHint)

            ' The sticky method is restored before the handler is attached, so this assignment
            ' neither raises SettingsChanged nor rewrites _lastMethod.
            _cboMethod.SelectedIndex = CInt(_lastMethod)

            AddHandler _cboMethod.SelectedIndexChanged, Sub(s, e) OnChanged()
        End Sub

        Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property Method As ArcMethod
            Get
                ' Math.Max turns SelectedIndex -1 (no selection) into Center instead of an
                ' undefined enum value.
                Return CType(Math.Max(0, _cboMethod.SelectedIndex), ArcMethod)
            End Get
        End Property

        Public Sub SetMethod(m As ArcMethod)
            ' If the index differs, SelectedIndexChanged fires and OnChanged runs, so a call from
            ' code also updates _lastMethod and raises SettingsChanged.
            _cboMethod.SelectedIndex = CInt(m)
        End Sub

        Public Sub SetHint(text As String)
            _lblHint.Text = text
        End Sub

        Private Sub OnChanged()
            _lastMethod = Method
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
            ' Saved on every close attempt, including the ones cancelled just below.
            _lastLocation = Location
            If e.CloseReason = CloseReason.UserClosing AndAlso Not _closingFromCommand Then
                e.Cancel = True
                ' BeginInvoke raises the event only after this closing handler has returned, so a
                ' listener can safely call CloseFromCommand.
                BeginInvoke(New Action(Sub() RaiseEvent CancelRequested(Me, EventArgs.Empty)))
            Else
                MyBase.OnFormClosing(e)
            End If
        End Sub

        Public Sub CloseFromCommand()
            _closingFromCommand = True
            Close()
        End Sub

        Public Sub ShowNear(owner As Form, canvas As Control)
            ' Uses the stored point if it has a value; otherwise 12 px in from the canvas's
            ' top-left corner, converted to screen coordinates.
            Location = If(_lastLocation, canvas.PointToScreen(New Point(12, 12)))
            Show(owner)
        End Sub

    End Class
End Namespace
