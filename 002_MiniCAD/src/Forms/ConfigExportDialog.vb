' Asks which optional parts go into a configuration export, using a fixed-size modal dialog with
' three check boxes that are read back through IncludeAdmin, IncludeReports and IncludeApiKey. The
' caller shows the dialog, checks that the result is OK, and then reads those properties. Each
' property reports its box's state at the moment it is read.
Imports MiniCAD.Localization

Namespace MiniCAD.Forms
    Friend Class ConfigExportDialog
        Inherits Form

        Private ReadOnly _chkAdmin As CheckBox
        Private ReadOnly _chkReports As CheckBox
        Private ReadOnly _chkApiKey As CheckBox

        Public ReadOnly Property IncludeAdmin As Boolean
            Get
                Return _chkAdmin.Checked
            End Get
        End Property

        Public ReadOnly Property IncludeReports As Boolean
            Get
                Return _chkReports.Checked
            End Get
        End Property

        Public ReadOnly Property IncludeApiKey As Boolean
            Get
                Return _chkApiKey.Checked
            End Get
        End Property

        Public Sub New()
            MyBase.New()

            Text = Loc.T("ConfigExport_Title")
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            ShowInTaskbar = False
            StartPosition = FormStartPosition.CenterParent
            Font = New Font("Segoe UI", 9.0F)
            ClientSize = New Size(460, 250)

            Dim lblIntro As New Label() With {
                .Text = Loc.T("ConfigExport_Intro"),
                .Location = New Point(16, 14),
                .Size = New Size(428, 64)
            }

            ' The admin box can be ticked only if the admin file exists when the dialog is built.
            ' Otherwise it starts unticked and disabled, so IncludeAdmin stays False.
            _chkAdmin = New CheckBox() With {
                .Text = Loc.T("ConfigExport_IncludeAdmin"),
                .Location = New Point(18, 84),
                .AutoSize = True,
                .Checked = System.IO.File.Exists(Drawing.ConfigurationPackage.AdminFilePath),
                .Enabled = System.IO.File.Exists(Drawing.ConfigurationPackage.AdminFilePath)
            }

            ' Reports start included and the API key starts excluded, so IncludeApiKey is True
            ' only if the user ticks it.
            _chkReports = New CheckBox() With {
                .Text = Loc.T("ConfigExport_IncludeReports"),
                .Location = New Point(18, 112),
                .AutoSize = True,
                .Checked = True
            }

            _chkApiKey = New CheckBox() With {
                .Text = Loc.T("ConfigExport_IncludeApiKey"),
                .Location = New Point(18, 140),
                .AutoSize = True,
                .Checked = False
            }

            Dim lblWarning As New Label() With {
                .Text = Loc.T("ConfigExport_Warning"),
                .Location = New Point(16, 168),
                .Size = New Size(428, 36),
                .ForeColor = Color.FromArgb(160, 80, 0)
            }

            ' Each button's DialogResult closes the modal dialog with that result when clicked,
            ' and AcceptButton and CancelButton tie the buttons to Enter and Escape.
            Dim btnOk As New Button() With {
                .Text = Loc.T("ConfigExport_Ok"),
                .DialogResult = DialogResult.OK,
                .Location = New Point(254, 210),
                .Size = New Size(100, 28)
            }
            Dim btnCancel As New Button() With {
                .Text = Loc.T("ConfigExport_Cancel"),
                .DialogResult = DialogResult.Cancel,
                .Location = New Point(360, 210),
                .Size = New Size(84, 28)
            }

            AcceptButton = btnOk
            CancelButton = btnCancel

            ' Every control uses a fixed position inside the 460 by 250 client area, which is why
            ' the border style keeps the dialog from being resized.
            Controls.AddRange(
                {lblIntro, _chkAdmin, _chkReports, _chkApiKey, lblWarning, btnOk, btnCancel}
            )
        End Sub
    End Class
End Namespace
