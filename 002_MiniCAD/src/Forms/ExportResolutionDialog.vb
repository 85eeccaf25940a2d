Imports System.Drawing
Imports System.Windows.Forms
Imports MiniCAD.Localization

Namespace MiniCAD.Forms
    ''' <summary>
    ''' Dialog usato dal comando "Esporta Immagine" per chiedere all'utente la
    ''' larghezza target in pixel (lato lungo). Larghezza predefinita 4000.
    ''' </summary>
    Friend Class ExportResolutionDialog
        Inherits Form

        ''' <summary>
        ''' Created in BuildUI, which the constructor calls, so TargetLongSidePx can be read at any
        ''' point after construction and returns a value between 200 and 20000.
        ''' </summary>
        Private _nudPx As NumericUpDown

        ''' <summary>
        ''' Dark palette shared by all instances; BgMid and BorderCol reach the buttons through
        ''' StyleBtn, and AccentBlue then overrides the OK button's background.
        ''' </summary>
        Private Shared ReadOnly BgDark As Color = Color.FromArgb(40, 40, 55)
        Private Shared ReadOnly BgMid As Color = Color.FromArgb(50, 50, 68)
        Private Shared ReadOnly BgCtrl As Color = Color.FromArgb(55, 55, 72)
        Private Shared ReadOnly BorderCol As Color = Color.FromArgb(80, 80, 105)
        Private Shared ReadOnly FgMain As Color = Color.White
        Private Shared ReadOnly FgSub As Color = Color.LightGray
        Private Shared ReadOnly AccentBlue As Color = Color.FromArgb(50, 62, 90)

        ' Larghezza target in pixel (lato lungo), letto dall'utente.
        Public ReadOnly Property TargetLongSidePx As Integer
            Get
                ' NumericUpDown keeps Value inside its Minimum and Maximum, so this
                ' Decimal-to-Integer conversion stays within 200..20000.
                Return CInt(_nudPx.Value)
            End Get
        End Property

        ''' <summary>
        ''' A default outside the allowed range is clamped in BuildUI rather than rejected.
        ''' </summary>
        Public Sub New(Optional defaultPx As Integer = 4000)
            Text = Loc.T("ExportResolutionDialog_Title")
            Size = New Size(360, 190)
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            StartPosition = FormStartPosition.CenterParent
            BackColor = BgDark
            ForeColor = FgMain
            BuildUI(defaultPx)
        End Sub

        Private Sub BuildUI(defaultPx As Integer)
            Dim lblInfo As New Label With {
                .Text = Loc.T("ExportResolutionDialog_Lbl_Info"),
                .Location = New Point(12, 16),
                .Size = New Size(320, 34),
                .ForeColor = FgSub,
                .BackColor = BgDark
            }
            Controls.Add(lblInfo)

            ' The initializer sets Minimum and Maximum before Value, and Value is pre-clamped, so
            ' no out-of-range exception can occur: defaultPx 50 gives Max(200, Min(20000, 50)) =
            ' 200, 30000 gives 20000, and 4000 stays 4000.
            _nudPx = New NumericUpDown With {
                .Location = New Point(12, 54),
                .Width = 120,
                .Minimum = 200,
                .Maximum = 20000,
                .Increment = 500,
                .Value = Math.Max(200, Math.Min(20000, defaultPx)),
                .ThousandsSeparator = True,
                .BackColor = BgCtrl,
                .ForeColor = FgMain
            }
            Controls.Add(_nudPx)

            Dim lblPx As New Label With {
                .Text = Loc.T("ExportResolutionDialog_Lbl_Px"),
                .Location = New Point(140, 58),
                .AutoSize = True,
                .ForeColor = FgSub,
                .BackColor = BgDark
            }
            Controls.Add(lblPx)

            ' DialogResult on each button closes the modal dialog with that result, so no Click
            ' handlers are needed.
            Dim btnOk As New Button With {
                .Text = Loc.T("Common_OK"),
                .Location = New Point(150, 110),
                .Width = 80,
                .Height = 28,
                .DialogResult = DialogResult.OK
            }
            Dim btnCancel As New Button With {
                .Text = Loc.T("Common_Cancel"),
                .Location = New Point(238, 110),
                .Width = 80,
                .Height = 28,
                .DialogResult = DialogResult.Cancel
            }
            ' StyleBtn gives both buttons BgMid, so the AccentBlue assignment must come after it
            ' or the OK highlight would be overwritten.
            StyleBtn(btnOk)
            StyleBtn(btnCancel)
            btnOk.BackColor = AccentBlue
            Controls.Add(btnOk)
            Controls.Add(btnCancel)

            ' Enter confirms with OK and Esc cancels.
            AcceptButton = btnOk
            CancelButton = btnCancel
        End Sub

        ''' <summary>
        ''' The border colour only has a visible effect because FlatStyle is set to Flat.
        ''' </summary>
        Private Sub StyleBtn(b As Button)
            b.BackColor = BgMid
            b.ForeColor = FgMain
            b.FlatStyle = FlatStyle.Flat
            b.FlatAppearance.BorderColor = BorderCol
        End Sub
    End Class
End Namespace
