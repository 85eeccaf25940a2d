' Modal dialog that asks which data source the offer command should use. Each of the two large
' buttons records a SourceChoice and closes with OK, while Cancel or Esc closes with Cancel.
' Choice starts as Database and only ConfirmAndClose changes it, so a caller must check
' DialogResult before trusting it.
Namespace MiniCAD.Forms

    ''' <summary>
    ''' Dialog per scegliere la sorgente dei dati per il comando Offerta.
    ''' </summary>
    Friend Class OffertaSourceChoiceDialog

        ''' <summary>
        ''' Values the dialog can return through Choice.
        ''' </summary>
        Public Enum SourceChoice
            Database
            Drawing
        End Enum

        ''' <summary>
        ''' Database is the default and is also what remains after a cancel.
        ''' </summary>
        Public Property Choice As SourceChoice = SourceChoice.Database

        Public Sub New()
            Text = Localization.Loc.T("OffertaSourceChoiceDialog_Title")
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterParent
            ClientSize = New Size(380, 176)
            MaximizeBox = False
            MinimizeBox = False
            BackColor = Color.FromArgb(40, 40, 55)
            ForeColor = Color.White

            Dim lbl As New Label With {
                .Text = Localization.Loc.T("OffertaSourceChoiceDialog_Question"),
                .Location = New Point(16, 14),
                .Size = New Size(348, 34),
                .ForeColor = Color.LightGray
            }

            Dim btnDb As New Button With {
                .Text = Localization.Loc.T("OffertaSourceChoiceDialog_Btn_Database"),
                .Location = New Point(16, 56),
                .Size = New Size(348, 40),
                .FlatStyle = FlatStyle.Flat,
                .BackColor = Color.FromArgb(55, 90, 145),
                .ForeColor = Color.White
            }
            btnDb.FlatAppearance.BorderColor = Color.FromArgb(80, 100, 130)
            ' Both source buttons go through ConfirmAndClose, so the choice is stored before the
            ' dialog reports OK.
            AddHandler btnDb.Click, Sub() ConfirmAndClose(SourceChoice.Database)

            Dim btnQuote As New Button With {
                .Text = Localization.Loc.T("OffertaSourceChoiceDialog_Btn_Drawing"),
                .Location = New Point(16, 102),
                .Size = New Size(348, 40),
                .FlatStyle = FlatStyle.Flat,
                .BackColor = Color.FromArgb(55, 90, 145),
                .ForeColor = Color.White
            }
            btnQuote.FlatAppearance.BorderColor = Color.FromArgb(80, 100, 130)
            AddHandler btnQuote.Click, Sub() ConfirmAndClose(SourceChoice.Drawing)

            ' Its DialogResult of Cancel closes the dialog without touching Choice.
            Dim btnCancel As New Button With {
                .Text = Localization.Loc.T("Common_Cancel"),
                .Location = New Point(284, 148),
                .Size = New Size(80, 24),
                .FlatStyle = FlatStyle.Flat,
                .DialogResult = DialogResult.Cancel,
                .BackColor = Color.FromArgb(55, 55, 70),
                .ForeColor = Color.LightGray
            }
            btnCancel.FlatAppearance.BorderColor = Color.FromArgb(80, 100, 130)

            ' Esc triggers Cancel; no AcceptButton is set, so no source is picked by default.
            CancelButton = btnCancel
            Controls.AddRange({lbl, btnDb, btnQuote, btnCancel})
        End Sub

        ''' <summary>
        ''' Choice is set before DialogResult and Close, so it is already in place when ShowDialog
        ''' returns OK.
        ''' </summary>
        Private Sub ConfirmAndClose(selectedChoice As SourceChoice)
            Choice = selectedChoice
            DialogResult = DialogResult.OK
            Close()
        End Sub
    End Class
End Namespace
