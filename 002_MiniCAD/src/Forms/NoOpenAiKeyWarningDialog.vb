Imports System.Drawing
Imports System.Windows.Forms
Imports MiniCAD.Localization

Namespace MiniCAD.Forms
    ''' <summary>
    ''' Finestra di avviso mostrata quando l'utente tenta di usare l'AI Space
    ''' senza aver configurato una chiave API per alcun provider.
    ''' Include una checkbox "Non mostrare piu' questo avviso";
    ''' <see cref="DontShowAgain"/> restituisce lo stato della checkbox.
    ''' </summary>
    Friend Class NoOpenAiKeyWarningDialog
        Inherits Form

        ''' <summary>
        ''' Created in BuildUI from the constructor; its Checked state is read through
        ''' DontShowAgain, which works after the dialog closes as long as it is not yet disposed.
        ''' </summary>
        Private _chkDontShowAgain As CheckBox

        ''' <summary>
        ''' Palette shared by all instances: BgDark for the window and labels, AccentBlue and
        ''' BorderCol for the single button.
        ''' </summary>
        Private Shared ReadOnly BgDark As Color = Color.FromArgb(40, 40, 55)
        Private Shared ReadOnly BgMid As Color = Color.FromArgb(50, 50, 68)
        Private Shared ReadOnly BorderCol As Color = Color.FromArgb(80, 80, 105)
        Private Shared ReadOnly FgMain As Color = Color.White
        Private Shared ReadOnly FgSub As Color = Color.LightGray
        Private Shared ReadOnly AccentBlue As Color = Color.FromArgb(50, 62, 90)

        ' True se l'utente ha spuntato "Non mostrare piu' questo avviso".
        Public ReadOnly Property DontShowAgain As Boolean
            Get
                Return _chkDontShowAgain.Checked
            End Get
        End Property

        ''' <summary>
        ''' The message text comes from the caller and is shown unchanged; the title and checkbox
        ''' text come from localization.
        ''' </summary>
        Public Sub New(message As String)
            Text = Loc.T("MainForm_Msg_NoOpenAiKeyTitle")
            Size = New Size(420, 230)
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            StartPosition = FormStartPosition.CenterParent
            BackColor = BgDark
            ForeColor = FgMain
            BuildUI(message)
        End Sub

        Private Sub BuildUI(message As String)
            ' Label keeps a fixed 384x110 size, so long messages wrap, and text beyond that height
            ' is cut off.
            Dim lblMessage As New Label With {
                .Text = message,
                .Location = New Point(12, 12),
                .Size = New Size(384, 110),
                .ForeColor = FgSub,
                .BackColor = BgDark
            }
            Controls.Add(lblMessage)

            _chkDontShowAgain = New CheckBox With {
                .Text = Loc.T("MainForm_Msg_NoOpenAiKeyDontShowAgain"),
                .Location = New Point(12, 132),
                .AutoSize = True,
                .ForeColor = FgSub,
                .BackColor = BgDark
            }
            ' The checkbox state is independent of how the dialog closes, so it is meaningful
            ' whichever way the user leaves.
            Controls.Add(_chkDontShowAgain)

            Dim btnOk As New Button With {
                .Text = Loc.T("Common_OK"),
                .Location = New Point(316, 166),
                .Width = 80,
                .Height = 28,
                .DialogResult = DialogResult.OK,
                .BackColor = AccentBlue,
                .ForeColor = FgMain,
                .FlatStyle = FlatStyle.Flat
            }
            btnOk.FlatAppearance.BorderColor = BorderCol
            Controls.Add(btnOk)

            ' Enter and Esc both trigger the same OK button, so Esc closes with OK rather than
            ' Cancel; only the title-bar close box gives Cancel.
            AcceptButton = btnOk
            CancelButton = btnOk
        End Sub
    End Class
End Namespace
