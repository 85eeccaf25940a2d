' Opens the report designer for custom reports. ShowDesigner first checks the data-source settings
' in CheckPrerequisites and lets the user choose a new or existing .repx file. It then either
' builds a blank A4 report with a default SQL data source or loads the chosen file. It switches to
' Italian designer strings when the UI culture is Italian, makes sure the reports folder exists,
' and points the process's current directory at that folder for the modal designer session,
' restoring it in a Finally block.
Imports System.IO
Imports System.Threading
Imports DevExpress.Drawing.Printing
Imports DevExpress.LookAndFeel
Imports DevExpress.XtraReports.Localization
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraReports.UserDesigner
Imports DevExpress.DataAccess.Sql
Imports DevExpress.DataAccess.ConnectionParameters
Imports DevExpress.XtraBars.Localization
Imports DevExpress.Utils.Localization
Imports MiniCAD.Drawing
Imports MiniCAD.Forms
Imports MiniCAD.Localization

Namespace MiniCAD.Commands

    Public Module ReportDesigner

        ''' <summary>
        ''' Cartella persistente per i report custom.
        ''' Vive fuori da bin\Debug, in %APPDATA%\MiniCAD\CustomReports\.
        ''' </summary>
        Public ReadOnly Property CustomReportsFolder As String
            Get
                Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                                    "MiniCAD", "CustomReports")
            End Get
        End Property

        ''' <summary>
        ''' Elenca i percorsi dei file .repx presenti nella cartella persistente,
        ''' ordinati per nome (senza estensione).
        ''' </summary>
        Friend Function ListCustomReportPaths() As String()
            Try
                If Not Directory.Exists(CustomReportsFolder) Then Return Array.Empty(Of String)()
                ' Sorting ignores case and the extension, so Alpha.repx comes before beta.repx.
                Return Directory.GetFiles(CustomReportsFolder, "*.repx") _
                    .OrderBy(Function(f) Path.GetFileNameWithoutExtension(f), System.StringComparer.OrdinalIgnoreCase) _
                    .ToArray()
            Catch
                Return Array.Empty(Of String)()
            End Try
        End Function

        ''' <summary>
        ''' Apre un dialog per scegliere "nuovo report" o "apri report esistente" e
        ''' carica il report selezionato nel designer. La collection di report custom
        ''' risiede in %APPDATA%\MiniCAD\CustomReports\ (vedi CustomReportsFolder).
        ''' </summary>
        ''' <param name="ownerForm">Form proprietario (passato al designer)</param>
        Public Sub ShowDesigner(ownerForm As Form)
            ' Stops before any dialog appears when the data-source settings cannot support a
            ' report.
            If Not CheckPrerequisites(ownerForm) Then Return

            Dim selectedExistingPath As String = Nothing
            Using choiceDlg As New ReportDesignerChoiceDialog()
                If choiceDlg.ShowDialog(ownerForm) <> DialogResult.OK Then Return
                selectedExistingPath = choiceDlg.SelectedExistingPath
            End Using

            Cursor.Current = Cursors.WaitCursor

            Dim report As XtraReport
            ' A Nothing path from the choice dialog means a new report was requested.
            If selectedExistingPath Is Nothing Then
                ' Crea un report nuovo con una DetailBand (minimo strutturale richiesto da XtraReport)
                report = New XtraReport()
                report.Bands.Add(New DetailBand())
                report.DisplayName = Loc.T("ReportDesigner_NewReportName")
                report.PaperKind = DXPaperKind.A4
                AttachDefaultConnection(report)
            Else
                Try
                    ' If loading fails, the wait cursor is reset before the error message, and the
                    ' method returns before the folder or current directory is changed.
                    report = XtraReport.FromFile(selectedExistingPath, True)
                Catch ex As Exception
                    Cursor.Current = Cursors.Default
                    MessageBox.Show(Loc.T("ReportDesigner_Msg_OpenError", ex.Message),
                                    Loc.T("ReportDesigner_Title"),
                                    MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End Try
            End If

            ' Runs before the designer is created so that its captions use the active localizers.
            ApplyItalianDesignerLocalizationIfNeeded()

            ' Assicura che la cartella persistente esista prima di aprire il designer.
            Directory.CreateDirectory(CustomReportsFolder)

            ' Per compatibilita' col designer standard (save/save-as di nuovi report),
            ' impostiamo temporaneamente la cartella corrente sulla cartella persistente
            ' durante la sessione di designer.
            Dim previousDir = Environment.CurrentDirectory
            Try
                ' The current directory is process-wide, so anything that resolves relative paths
                ' during the session resolves them against the reports folder until Finally
                ' restores the previous one.
                Environment.CurrentDirectory = CustomReportsFolder

                Using userLookAndFeel As New UserLookAndFeel(ownerForm)
                    userLookAndFeel.SetSkinStyle("Office 2019 Black")

                    Using designerForm As New XRDesignFormEx()
                        designerForm.SaveState = False
                        designerForm.OpenReport(report, userLookAndFeel)
                        designerForm.WindowState = FormWindowState.Maximized
                        ' The wait cursor is cleared before the modal designer appears; Finally
                        ' clears it again if opening throws.
                        Cursor.Current = Cursors.Default
                        designerForm.ShowDialog(ownerForm)
                    End Using
                End Using
            Finally
                Cursor.Current = Cursors.Default
                Environment.CurrentDirectory = previousDir
            End Try
        End Sub

        Private Sub ApplyItalianDesignerLocalizationIfNeeded()
            ' Any UI language other than Italian keeps the localizers already active. Once set,
            ' the Italian ones stay active after the designer closes.
            If Not String.Equals(Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName, "it", StringComparison.OrdinalIgnoreCase) Then Return
            ReportLocalizer.Active = New Localization.ItalianReportDesignerLocalizer()
            BarLocalizer.Active = New Localization.ItalianBarLocalizer()
        End Sub

        Private Sub AttachDefaultConnection(report As XtraReport)
            ' Only new reports get this data source; reports loaded from file keep their own.
            Dim csParams As New CustomStringConnectionParameters(AppSettings.AsOfferteConnectionString)
            Dim ds As New SqlDataSource("AcadSelector", csParams)
            ' The data source is registered among the report's components as well as being set as
            ' its bound source.
            report.ComponentStorage.Add(ds)
            report.DataSource = ds
        End Sub

        Private Function CheckPrerequisites(ownerForm As Form) As Boolean
            ' Checks run in order, and the first failure shows its own message and returns False.
            ' All three must pass: the mode is enabled, API mode is off, and a non-blank
            ' connection string is set.
            If Not AppSettings.UseAsOfferte Then
                MessageBox.Show(Loc.T("ReportDesigner_Msg_OnlyAsOfferteMode"), Loc.T("ReportDesigner_Title"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If
            If AppSettings.AsOfferteUsesApi Then
                MessageBox.Show(Loc.T("ReportDesigner_Msg_ApiModeNotSupported"),
                                Loc.T("ReportDesigner_Title"),
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If
            If String.IsNullOrWhiteSpace(AppSettings.AsOfferteConnectionString) Then
                MessageBox.Show(Loc.T("ReportDesigner_Msg_NoConnectionString"),
                                Loc.T("ReportDesigner_Title"),
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If
            Return True
        End Function

    End Module

    Friend Class MiniCADPreviewLocalizer
        Inherits DevExpress.XtraPrinting.Localization.PreviewLocalizer

        Public Overrides Function GetLocalizedString(id As DevExpress.XtraPrinting.Localization.PreviewStringId) As String
            ' Only three preview string ids get fixed Italian text; every other id falls back to
            ' the base localizer.
            Select Case id
                Case DevExpress.XtraPrinting.Localization.PreviewStringId.DefaultFormSettingsCaption,
                     DevExpress.XtraPrinting.Localization.PreviewStringId.ParametersPanelAppearance_Settings
                    Return "Impostazioni report"
                Case DevExpress.XtraPrinting.Localization.PreviewStringId.Toolbar_ItemCaption_Refresh
                    Return "Aggiorna"
                Case Else
                    Return MyBase.GetLocalizedString(id)
            End Select
        End Function

    End Class

End Namespace
