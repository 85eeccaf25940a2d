Namespace MiniCAD.Forms

    ''' <summary>
    ''' Schermata iniziale fra splash/impostazioni e finestra principale: nuovo disegno,
    ''' apertura di un progetto esistente (i tipi di file di File > Apri) oppure annulla, che
    ''' chiude il programma.
    ''' </summary>
    Friend Class StartupForm
        Inherits Form

        ''' <summary>
        ''' Cancel is the default Result: if the form closes without a button choice, Result is
        ''' still Cancel.
        ''' </summary>
        Public Enum StartupResult
            Cancel
            NewDrawing
            OpenProject
        End Enum

        ''' <summary>Cancel until a choice closes the form, so closing the window ends the program.</summary>
        Public Property Result As StartupResult = StartupResult.Cancel

        ''' <summary>The file chosen with OpenProject; empty otherwise.</summary>
        Public Property SelectedFilePath As String = String.Empty

        ''' <summary>
        ''' Layout in client pixels: the label spans Y 14 to 48, the two 40 px buttons span 56 to 96
        ''' and 102 to 142, and Cancel spans 160 to 186, leaving a 10 px bottom margin in the 196 px
        ''' height.
        ''' </summary>
        Public Sub New()
            Text = "MiniCAD"
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterScreen
            ClientSize = New Size(380, 196)
            MaximizeBox = False
            MinimizeBox = False
            BackColor = Color.FromArgb(40, 40, 55)
            ForeColor = Color.White

            Dim lbl As New Label With {
                .Text = Localization.Loc.T("StartupForm_Question"),
                .Location = New Point(16, 14),
                .Size = New Size(348, 34),
                .ForeColor = Color.LightGray
            }
            Dim btnNew = MakeButton(Localization.Loc.T("StartupForm_Btn_New"), 56)
            AddHandler btnNew.Click, Sub() Choose(StartupResult.NewDrawing)
            Dim btnOpen = MakeButton(Localization.Loc.T("StartupForm_Btn_Open"), 102)
            AddHandler btnOpen.Click, Sub() OnOpenProject()

            ' The DialogResult.Cancel on this button closes a modal form without going through
            ' Choose, so Result stays Cancel.
            Dim btnCancel As New Button With {
                .Text = Localization.Loc.T("Common_Cancel"),
                .Location = New Point(284, 160),
                .Size = New Size(80, 26),
                .FlatStyle = FlatStyle.Flat,
                .DialogResult = DialogResult.Cancel,
                .BackColor = Color.FromArgb(55, 55, 70),
                .ForeColor = Color.LightGray
            }
            btnCancel.FlatAppearance.BorderColor = Color.FromArgb(80, 100, 130)
            ' Makes the Escape key press the Cancel button.
            CancelButton = btnCancel
            Controls.AddRange({lbl, btnNew, btnOpen, btnCancel})
        End Sub

        ''' <summary>
        ''' The button is 348 px wide at X 16, matching the label and leaving a 16 px margin on each
        ''' side of the 380 px client width.
        ''' </summary>
        Private Function MakeButton(text As String, top As Integer) As Button
            Dim btn As New Button With {
                .Text = text,
                .Location = New Point(16, top),
                .Size = New Size(348, 40),
                .FlatStyle = FlatStyle.Flat,
                .BackColor = Color.FromArgb(55, 90, 145),
                .ForeColor = Color.White
            }
            btn.FlatAppearance.BorderColor = Color.FromArgb(80, 100, 130)
            Return btn
        End Function

        Private Sub OnOpenProject()
            Using dlg As New OpenFileDialog()
                dlg.Filter = Localization.Loc.T("MainForm_Dialog_DwgDxfFilter")
                dlg.Title = Localization.Loc.T("MainForm_Dialog_OpenFileTitle")
                ' Dismissing the file dialog returns early and leaves the startup form open, so
                ' the user can choose again.
                If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
                ' The path is stored before Choose so it is already set when the caller sees
                ' OpenProject.
                SelectedFilePath = dlg.FileName
            End Using
            Choose(StartupResult.OpenProject)
        End Sub

        ''' <summary>
        ''' Result is set before DialogResult so it is ready when ShowDialog returns. Every choice
        ''' reports OK, so callers can tell the choices apart only through Result.
        ''' </summary>
        Private Sub Choose(choice As StartupResult)
            Result = choice
            DialogResult = DialogResult.OK
            Close()
        End Sub

    End Class
End Namespace
