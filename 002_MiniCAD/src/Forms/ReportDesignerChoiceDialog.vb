' Modal opening dialog for the report designer: the user either starts a new report or picks one
' of the files returned by ReportDesigner.ListCustomReportPaths. The paths are kept in _paths in
' the same order as the list box items, so a list index maps directly to a path. Every confirming
' action goes through ConfirmAndClose, which stores the path (Nothing for a new report) and closes
' with OK. A separate button opens the custom reports folder in the shell without closing the
' dialog.
Imports System.IO
Imports MiniCAD.Commands

Namespace MiniCAD.Forms

    ''' <summary>
    ''' Dialog iniziale del designer report: scegli tra "Nuovo" e un report
    ''' esistente. Se esistente, mostra la lista dei report nella cartella
    ''' dei report personalizzati.
    ''' </summary>
    Friend Class ReportDesignerChoiceDialog

        ''' <summary>
        ''' Parallel to the _lst items: item i in the list is the file _paths(i).
        ''' </summary>
        Private _paths As String()

        ''' <summary>
        ''' Nothing = nuovo report, altrimenti percorso del report da
        ''' modificare.
        ''' </summary>
        Public ReadOnly Property SelectedExistingPath As String = Nothing

        Public Sub New()
            Text = Localization.Loc.T("ReportDesignerChoiceDialog_Title")
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterParent
            ClientSize = New Size(420, 420)
            MaximizeBox = False
            MinimizeBox = False
            BackColor = Color.FromArgb(40, 40, 55)
            ForeColor = Color.White

            Dim lbl As New Label With {
                .Text = Localization.Loc.T("ReportDesignerChoiceDialog_Question"),
                .Location = New Point(16, 14),
                .Size = New Size(388, 34),
                .ForeColor = Color.LightGray
            }

            Dim btnNew As New Button With {
                .Text = Localization.Loc.T("ReportDesignerChoiceDialog_Btn_New"),
                .Location = New Point(16, 52),
                .Size = New Size(388, 40),
                .FlatStyle = FlatStyle.Flat,
                .BackColor = Color.FromArgb(55, 90, 145),
                .ForeColor = Color.White
            }
            btnNew.FlatAppearance.BorderColor = Color.FromArgb(80, 100, 130)
            ' Nothing is the value that means "new report" to the caller.
            AddHandler btnNew.Click, Sub() ConfirmAndClose(Nothing)

            Dim lblExist As New Label With {
                .Text = Localization.Loc.T("ReportDesignerChoiceDialog_Label_Existing"),
                .Location = New Point(16, 106),
                .AutoSize = True,
                .ForeColor = Color.LightGray
            }

            _lst = New ListBox With {
                .Location = New Point(16, 130),
                .Size = New Size(388, 210),
                .BackColor = Color.FromArgb(55, 55, 70),
                .ForeColor = Color.White,
                .BorderStyle = BorderStyle.FixedSingle
            }
            ' The edit button follows the list selection, so it is disabled whenever nothing is
            ' selected.
            AddHandler _lst.SelectedIndexChanged, Sub() _btnEditSelected.Enabled = _lst.SelectedIndex >= 0
            ' Double-click opens the selected report directly, the same as the edit button.
            AddHandler _lst.DoubleClick, Sub()
                                             If _lst.SelectedIndex >= 0 Then ConfirmAndClose(_paths(_lst.SelectedIndex))
                                         End Sub

            ' Bottone dedicato "Modifica report selezionato" — sotto la list,
            ' prima della riga "Apri cartella report".
            _btnEditSelected = New Button With {
                .Text = Localization.Loc.T("ReportDesignerChoiceDialog_Btn_EditSelected"),
                .Location = New Point(16, 348),
                .Size = New Size(388, 32),
                .FlatStyle = FlatStyle.Flat,
                .BackColor = Color.FromArgb(55, 55, 70),
                .ForeColor = Color.White,
                .Enabled = False
            }
            _btnEditSelected.FlatAppearance.BorderColor = Color.FromArgb(80, 100, 130)
            AddHandler _btnEditSelected.Click, Sub()
                                                   If _lst.SelectedIndex >= 0 Then ConfirmAndClose(_paths(_lst.SelectedIndex))
                                               End Sub

            Dim btnFolder As New Button With {
                .Text = Localization.Loc.T("ReportDesignerChoiceDialog_Btn_OpenFolder"),
                .Location = New Point(16, 386),
                .Size = New Size(220, 24),
                .FlatStyle = FlatStyle.Flat,
                .BackColor = Color.FromArgb(55, 55, 70),
                .ForeColor = Color.LightGray,
                .TextAlign = ContentAlignment.MiddleLeft
            }
            btnFolder.FlatAppearance.BorderColor = Color.FromArgb(80, 100, 130)
            AddHandler btnFolder.Click, AddressOf OnOpenFolder

            Dim btnCancel As New Button With {
                .Text = Localization.Loc.T("Common_Cancel"),
                .Location = New Point(324, 386),
                .Size = New Size(80, 24),
                .FlatStyle = FlatStyle.Flat,
                .DialogResult = DialogResult.Cancel,
                .BackColor = Color.FromArgb(55, 55, 70),
                .ForeColor = Color.LightGray
            }
            btnCancel.FlatAppearance.BorderColor = Color.FromArgb(80, 100, 130)

            CancelButton = btnCancel
            Controls.AddRange({lbl, btnNew, lblExist, _lst, _btnEditSelected, btnFolder, btnCancel})

            ' Runs last, once _lst exists.
            LoadExisting()
        End Sub

        Private Sub LoadExisting()
            _paths = ReportDesigner.ListCustomReportPaths()
            ' With no reports a message line is added and the list disabled, so that item can
            ' never be selected and used as an index into the empty _paths.
            If _paths.Length = 0 Then
                _lst.Items.Add(Localization.Loc.T("ReportDesignerChoiceDialog_Msg_NoReports"))
                _lst.Enabled = False
            Else
                ' Only the file name without extension is shown; the full path stays in _paths at
                ' the same index.
                For Each p In _paths
                    _lst.Items.Add(Path.GetFileNameWithoutExtension(p))
                Next
            End If
        End Sub

        Private Sub OnOpenFolder(sender As Object, e As EventArgs)
            Try
                ' The folder is created first so opening it works even before any report has been
                ' saved.
                Directory.CreateDirectory(ReportDesigner.CustomReportsFolder)
                ' UseShellExecute has the shell open the folder path with its default handler
                ' instead of starting it as a program.
                Dim psi As New ProcessStartInfo(ReportDesigner.CustomReportsFolder) With {
                    .UseShellExecute = True
                }
                Process.Start(psi)
            Catch ex As Exception
                ' Any failure is shown in an error box, and the dialog stays open.
                MessageBox.Show(Localization.Loc.T("ReportDesignerChoiceDialog_Msg_OpenFolderError", ex.Message),
                                Localization.Loc.T("ReportDesignerChoiceDialog_Title"),
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Sub

        Private Sub ConfirmAndClose(existingPath As String)
            ' Writes the backing field because the property is read-only; after a cancel it stays
            ' Nothing, the same as "new", so callers must also check DialogResult.
            _SelectedExistingPath = existingPath
            DialogResult = DialogResult.OK
            Close()
        End Sub
    End Class
End Namespace
