' Builds a two-column settings dialog whose controls read from and write to the AppSettings store:
' the left column holds the language choice and two connection-profile blocks, and the right
' column holds folder paths, report banner choices and the action buttons. BuildUI lays everything
' out top-down with a separate running y cursor per column, then fills the fields from AppSettings
' and sizes the form to the taller column. Language changes, profile activation and the API key
' persist at once, while folders, banners and connection strings persist through their own save
' buttons or Confirm All. BuildConnectionBlock serves both profile blocks and hands back a commit
' delegate that OnConfirmAll invokes. Loading from a file only fills fields; nothing is saved
' until a save button is pressed.
Imports System.Drawing
Imports System.Windows.Forms
Imports MiniCAD.Drawing

Namespace MiniCAD.Forms

''' <summary>
''' Controls are created in BuildUI, which the constructor calls, so every control field below is
''' Nothing until then.
''' </summary>
Friend Class ApplicationSettingsDialog
    Inherits Form

    ' ── Language controls ──────────────────────────────────────────────────────
    Private _cboLanguage      As ComboBox
    ''' <summary>
    ''' Parallel to the four items added to the language combo in BuildLanguageBlock, so the combo's
    ''' SelectedIndex indexes this array directly; a new language must be added at the same position
    ''' in both.
    ''' </summary>
    Private ReadOnly _languageCodes() As String = {"it", "en", "de", "es"}

    ' ── Database controls ──────────────────────────────────────────────────────
    Private _cboDbProfile  As ComboBox
    ''' <summary>
    ''' One text box serves both modes of a profile: it holds a connection string, or a base URL
    ''' when the API checkbox is ticked.
    ''' </summary>
    Private _txtDbConn     As TextBox
    ''' <summary>
    ''' Assigned through a ByRef parameter of BuildConnectionBlock and invoked by OnConfirmAll to
    ''' save the typed Principale profile name and string.
    ''' </summary>
    Private _commitDb      As Action

    ' ── ASofferte Database controls ────────────────────────────────────────────
    Private _cboAsProfile  As ComboBox
    Private _txtAsConn     As TextBox
    ''' <summary>
    ''' Same role for the ASofferte block; this delegate picks the API save or the plain save from
    ''' the checkbox state at the moment it runs.
    ''' </summary>
    Private _commitAsOfferte As Action

    ' ── ASofferte API mode checkbox ────────────────────────────────────────────
    Private _chkAsApi      As CheckBox

    ' ── Folder controls ────────────────────────────────────────────────────────
    Private _txtBlocks       As TextBox
    ''' <summary>
    ''' Each folder box is created by AddFolderRow through ByRef, filled from AppSettings at the end
    ''' of BuildUI, and saved by both OnSaveFolders and OnConfirmAll.
    ''' </summary>
    Private _txtBlocks3D     As TextBox
    Private _txtImages       As TextBox
    Private _txtCartigli     As TextBox
    Private _txtSchedeTecniche As TextBox
    Private _txtSimboliEsecutivi As TextBox

    ' ── Report Banners controls ────────────────────────────────────────────────
    Private _txtReportBanners As TextBox
    ''' <summary>
    ''' The four banner combos are DropDownList and are rebuilt by RefreshBannerCombos; the first
    ''' item of each is the localized none entry.
    ''' </summary>
    Private _cboTopBanner     As ComboBox
    Private _cboBottomBanner  As ComboBox
    Private _cboBannerPgIni   As ComboBox
    Private _cboFirma         As ComboBox
    ''' <summary>
    ''' Matched against the lower-cased extension, so ".PNG" or ".Jpg" files are listed too.
    ''' </summary>
    Private ReadOnly Shared BannerImageExtensions() As String = {".png", ".jpg", ".jpeg", ".bmp"}

    ' ── Shared ─────────────────────────────────────────────────────────────────
    Private _lblStatus    As Label

    ' ── Layout constants ───────────────────────────────────────────────────────
    Private Const LeftX   As Integer = 16
    ''' <summary>
    ''' Both columns are 400 wide: column A runs from x=16 to 416 and column B from 440 to 840, the
    ''' divider at x=428 sits mid-gap, and the 856 client width repeats the 16 margin on the right.
    ''' </summary>
    Private Const ColWidth As Integer = 400
    Private Const ColGap  As Integer = 24
    Private Const RightX  As Integer = LeftX + ColWidth + ColGap   ' 440

    ' ── Theme ──────────────────────────────────────────────────────────────────
    Private Shared ReadOnly BgDark    As Color = Color.FromArgb(40, 40, 55)
    Private Shared ReadOnly BgCtrl    As Color = Color.FromArgb(55, 55, 72)
    Private Shared ReadOnly FgMain    As Color = Color.White
    Private Shared ReadOnly FgSub     As Color = Color.LightGray
    Private Shared ReadOnly AccentBlue As Color = Color.FromArgb(50, 62, 90)
    Private Shared ReadOnly BorderCol As Color = Color.FromArgb(80, 80, 105)

    ''' <summary>
    ''' The title and fixed border are set first; BuildUI then sets ClientSize from the content it
    ''' lays out.
    ''' </summary>
    Public Sub New()
        Text            = MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_Title")
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition   = FormStartPosition.CenterParent
        MaximizeBox     = False
        MinimizeBox     = False
        BackColor       = BgDark
        ForeColor       = FgMain
        BuildUI()
    End Sub

    Private Sub BuildUI()
        ' Separate y cursors for the left (y1) and right (y2) columns; each builder takes the
        ' current cursor and returns the y just below what it added.
        Dim y1 As Integer = 12
        Dim y2 As Integer = 12

        ' ── Load from File ─────────────────────────────────────────────────────
        Dim btnLoadFile As New Button With {
            .Text = MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_BtnLoadFromFile"),
            .Location  = New Point(LeftX, y1),
            .Width     = 160, .Height = 26,
            .BackColor = AccentBlue, .ForeColor = FgMain,
            .FlatStyle = FlatStyle.Flat
        }
        AddHandler btnLoadFile.Click, AddressOf OnLoadFromFile
        Controls.Add(btnLoadFile)

        ' ── API Key button ─────────────────────────────────────────────────────
        Dim btnApiKey As New Button With {
            .Text = MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_BtnApiKey"),
            .Location  = New Point(256, y1),
            .Width     = 160, .Height = 26,
            .BackColor = AccentBlue, .ForeColor = FgMain,
            .FlatStyle = FlatStyle.Flat
        }
        AddHandler btnApiKey.Click, AddressOf OnEditApiKey
        Controls.Add(btnApiKey)

        ' 26 for the button height plus 8 of spacing before the language section.
        y1 += 34

        ' ══════════════════════════════════════════════════════════════════════
        '   COLUMN A — Language + Database
        ' ══════════════════════════════════════════════════════════════════════
        y1 = BuildLanguageBlock(y1, LeftX, ColWidth)
        ' The separator is a 1-pixel panel; the extra 12 gives spacing before the next section.
        AddSeparator(LeftX, y1, ColWidth) : y1 += 12

        ' Database (Principale) profiles
        y1 = BuildConnectionBlock(y1, LeftX, ColWidth,
                                   MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_SectionDbMain"),
                                  _cboDbProfile, _txtDbConn, _commitDb,
                                  Function() AppSettings.DatabaseConnections,
                                  Function() AppSettings.DatabaseActiveConnectionName,
                                  AddressOf AppSettings.ActivateDatabaseConnection,
                                  AddressOf AppSettings.SaveDatabaseConnectionProfile,
                                  AddressOf AppSettings.DeleteDatabaseConnectionProfile)

        ' The ASofferte block below turns on API mode, passing the API save delegate and receiving
        ' the created checkbox into _chkAsApi; the Principale block above omits these, so its
        ' commit always uses the plain save.
        AddSeparator(LeftX, y1, ColWidth) : y1 += 12

        ' ASofferte Database profiles
        y1 = BuildConnectionBlock(y1, LeftX, ColWidth,
                                  MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_SectionDbAsOfferte"),
                                  _cboAsProfile, _txtAsConn, _commitAsOfferte,
                                  Function() AppSettings.AsOfferteConnections,
                                  Function() AppSettings.AsOfferteActiveConnectionName,
                                  AddressOf AppSettings.ActivateAsOfferteConnection,
                                  AddressOf AppSettings.SaveAsOfferteConnectionProfile,
                                  AddressOf AppSettings.DeleteAsOfferteConnectionProfile,
                                  True,
                                  AddressOf AppSettings.SaveAsOfferteConnectionProfileApi,
                                  _chkAsApi)

        ' ══════════════════════════════════════════════════════════════════════
        '   COLUMN B — Folders
        ' ══════════════════════════════════════════════════════════════════════
        AddSectionLabel(MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_SectionFolders"), RightX, y2)
        y2 += ColGap

        ' Each folder row advances y by 48: 18 for its label line plus 30 for the text box line.
        y2 = AddFolderRow(MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_LabelBlocks2D"),      _txtBlocks,       RightX, y2, ColWidth)
        y2 = AddFolderRow(MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_LabelBlocks3D"),      _txtBlocks3D,     RightX, y2, ColWidth)
        y2 = AddFolderRow(MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_LabelImages"),        _txtImages,       RightX, y2, ColWidth)
        y2 = AddFolderRow(MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_LabelCartigli"),      _txtCartigli,     RightX, y2, ColWidth)
        y2 = AddFolderRow(MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_LabelSchedeTecniche"),_txtSchedeTecniche,RightX, y2, ColWidth)
        y2 = AddFolderRow(MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_LabelSimboliEsecutivi"), _txtSimboliEsecutivi, RightX, y2, ColWidth)

        y2 += 6

        ' Saves only the six folder paths; banners and connections are untouched.
        Dim btnSaveFolders As New Button With {
            .Text      = MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_BtnSaveFolders"),
            .Location  = New Point(RightX, y2),
            .Width     = 120, .Height = 26,
            .BackColor = AccentBlue, .ForeColor = FgMain,
            .FlatStyle = FlatStyle.Flat
        }
        AddHandler btnSaveFolders.Click, AddressOf OnSaveFolders
        Controls.Add(btnSaveFolders)
        y2 += 40

        ' ── Report Banners selection section (Column B, below folders) ────────
        AddSeparator(RightX, y2, ColWidth) : y2 += 12
        AddSectionLabel(MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_SectionReportBanners"), RightX, y2)
        y2 += ColGap

        y2 = AddFolderRow(MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_LabelReportBannersFolder"), _txtReportBanners, RightX, y2, ColWidth)
        ' Refresh the combos whenever the folder text changes so the lists
        ' always reflect what is on disk.
        AddHandler _txtReportBanners.TextChanged, Sub(s, e) RefreshBannerCombos()

        ' These combos are created after the TextChanged handler above is attached, which is why
        ' RefreshBannerCombos returns early while _cboTopBanner is Nothing.
        y2 = AddComboRow(MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_LabelTopBanner"),    _cboTopBanner,   RightX, y2, ColWidth)
        y2 = AddComboRow(MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_LabelBottomBanner"), _cboBottomBanner, RightX, y2, ColWidth)
        y2 = AddComboRow(MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_LabelBannerPgIni"),  _cboBannerPgIni, RightX, y2, ColWidth)
        y2 = AddComboRow(MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_LabelFirma"),        _cboFirma,       RightX, y2, ColWidth)

        y2 += 6
        Dim btnSaveBanners As New Button With {
            .Text      = MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_BtnSaveBanners"),
            .Location  = New Point(RightX, y2),
            .Width     = 120, .Height = 26,
            .BackColor = AccentBlue, .ForeColor = FgMain,
            .FlatStyle = FlatStyle.Flat
        }
        AddHandler btnSaveBanners.Click, AddressOf OnSaveBanners
        Controls.Add(btnSaveBanners)
        y2 += 40

        ' ── Status label ──────────────────────────────────────────────────────
        _lblStatus = New Label With {
            .Text      = "",
            .Location  = New Point(RightX, y2),
            .Size      = New Size(ColWidth, 18),
            .ForeColor = Color.LimeGreen,
            .AutoSize  = False
        }
        ' Column A is built before this label exists; its code writes to the label only from event
        ' handlers, which run after construction.
        Controls.Add(_lblStatus)
        y2 += 26

        ' ══════════════════════════════════════════════════════════════════════
        '   CONFIRM ALL
        ' ══════════════════════════════════════════════════════════════════════
        Dim btnConfirmAll As New Button With {
            .Text      = MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_BtnConfirmAll"),
            .Location  = New Point(RightX, y2),
            .Width     = 190, .Height = 30,
            .BackColor = Color.FromArgb(45, 120, 70), .ForeColor = FgMain,
            .FlatStyle = FlatStyle.Flat,
            .Font      = New Font("Segoe UI", 9, FontStyle.Bold)
        }
        ' Confirm All re-runs every section's save in one go; see OnConfirmAll for the order.
        AddHandler btnConfirmAll.Click, AddressOf OnConfirmAll
        Controls.Add(btnConfirmAll)

        ' ── Close button ──────────────────────────────────────────────────────
        Dim btnClose As New Button With {
            .Text       = MiniCAD.Localization.Loc.T("Common_Close"),
            .Location   = New Point(RightX + 310, y2 + 2),
            .Width      = 90, .Height = 26,
            .BackColor  = Color.FromArgb(55, 55, 70), .ForeColor = FgSub,
            .FlatStyle  = FlatStyle.Flat,
            .DialogResult = DialogResult.OK
        }
        ' The close button has no click handler; its DialogResult closes the dialog with OK, and
        ' as AcceptButton it also answers Enter, so closing by itself persists nothing.
        AcceptButton = btnClose
        Controls.Add(btnClose)
        y2 += 34

        ' ── Populate values from AppSettings ──────────────────────────────────
        _txtBlocks.Text          = AppSettings.BlocksBasePath
        _txtBlocks3D.Text        = AppSettings.Blocks3DBasePath
        _txtImages.Text          = AppSettings.ImagesBasePath
        _txtCartigli.Text          = AppSettings.CartigliBasePath
        _txtSchedeTecniche.Text    = AppSettings.SchedeTecnicheBasePath
        _txtSimboliEsecutivi.Text  = AppSettings.SimboliEsecutiviBasePath

        ' With no saved banners folder, the folder of the report file path serves as the default;
        ' this assignment raises TextChanged, which refreshes the combos.
        _txtReportBanners.Text = If(String.IsNullOrWhiteSpace(AppSettings.ReportBannersBasePath),
                                    IO.Path.GetDirectoryName(MiniCAD.Commands.OffertaReportPrinter.ReportPath),
                                    AppSettings.ReportBannersBasePath)
        ' The explicit refresh covers the case where the assignment above leaves the text
        ' unchanged, for example still empty, so no TextChanged fires and the combos would
        ' otherwise have no items.
        RefreshBannerCombos()

        ' ── Draw the vertical divider between the two columns ─────────────────
        Dim maxY As Integer = Math.Max(y1, y2)
        ' The divider spans from y=12 down to the bottom of the taller column; Math.Max keeps its
        ' height at least 1.
        Dim divider As New Panel With {
            .Location  = New Point(428, 12),
            .Size      = New Size(1, Math.Max(1, maxY - 12)),
            .BackColor = BorderCol
        }
        Controls.Add(divider)

        ' Width 856 = RightX 440 + column 400 + 16 margin; the height adds 19 below the taller
        ' column.
        ClientSize = New Size(856, maxY + 19)
    End Sub

    ' ══════════════════════════════════════════════════════════════════════════
    '   FOLDER ROW HELPER  ( label on one line, textbox + "…" on the next )
    ' ══════════════════════════════════════════════════════════════════════════
    Private Function AddFolderRow(labelText As String, ByRef box As TextBox,
                                  x As Integer, y As Integer,
                                  columnWidth As Integer) As Integer
        ' Returns the y for the next row; the ByRef box hands the new text box back to the
        ' caller's field.
        AddLabel(labelText, x, y) : y += 18
        Const btnW = 30
        ' With a 400 column the box is 400 - 30 - 6 = 364 wide and the 30-wide button starts at x
        ' + 370, ending flush with the column edge.
        Dim txtW = columnWidth - btnW - 6
        box = MakeTextBox(x, y, txtW)
        ' The button is raised 1 pixel so its 22-pixel height lines up with the text box.
        MakeBrowseButton(x + txtW + 6, y - 1, box)
        y += 30
        Return y
    End Function

    Private Function AddComboRow(labelText As String, ByRef cbo As ComboBox,
                                 x As Integer, y As Integer,
                                 columnWidth As Integer) As Integer
        AddLabel(labelText, x, y) : y += 18
        ' DropDownList forbids free text, so the selection is always one of the listed items.
        cbo = New ComboBox With {
            .Location      = New Point(x, y),
            .Width         = columnWidth,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .BackColor     = BgCtrl,
            .ForeColor     = FgMain
        }
        Controls.Add(cbo)
        y += 30
        Return y
    End Function

    ''' <summary>Rebuilds the items of the 4 banner combos from the PNG/JPG/
    ''' JPEG/BMP files found in the configured banners folder.  Each list
    ''' starts with the "none" entry so the user can clear the slot.</summary>
    Private Sub RefreshBannerCombos()
        ' Guards calls from the banners folder TextChanged handler while the combos are still
        ' Nothing.
        If _cboTopBanner Is Nothing Then Return
        Dim folder As String = _txtReportBanners.Text.Trim()
        Dim files As New List(Of String)
        ' A missing or empty folder leaves the list empty, so each combo shows only the none
        ' entry.
        If IO.Directory.Exists(folder) Then
            Try
                For Each f In IO.Directory.GetFiles(folder)
                    ' Only bare file names are kept, not full paths; these names are what
                    ' OnSaveBanners and OnConfirmAll store.
                    If BannerImageExtensions.Contains(IO.Path.GetExtension(f).ToLowerInvariant()) Then
                        files.Add(IO.Path.GetFileName(f))
                    End If
                Next
                ' Case-insensitive sorting keeps the lists in a stable order regardless of how the
                ' files are cased on disk.
                files.Sort(StringComparer.OrdinalIgnoreCase)
            Catch
                ' Ignore access errors - the combo will simply show only the "none" entry.
            End Try
        End If
        ' All four combos share one file list, but each restores its own saved value.
        PopulateBannerCombo(_cboTopBanner,    files, AppSettings.ReportBannerTopBanner)
        PopulateBannerCombo(_cboBottomBanner, files, AppSettings.ReportBannerBottomBanner)
        PopulateBannerCombo(_cboBannerPgIni,  files, AppSettings.ReportBannerBannerPgIni)
        PopulateBannerCombo(_cboFirma,        files, AppSettings.ReportBannerFirma)
    End Sub

    Private Sub PopulateBannerCombo(cbo As ComboBox, files As List(Of String), savedValue As String)
        ' Captured before Items.Clear, which drops the current selection.
        Dim preserved As String = TryCast(cbo.SelectedItem, String)
        Dim noneLabel As String = MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_BannerNone")
        cbo.Items.Clear()
        cbo.Items.Add(noneLabel)
        For Each f In files
            cbo.Items.Add(f)
        Next

        ' Selection priority: current selection > saved value > "none" entry
        If Not String.IsNullOrEmpty(preserved) AndAlso cbo.Items.Contains(preserved) Then
            cbo.SelectedItem = preserved
        ElseIf Not String.IsNullOrEmpty(savedValue) AndAlso cbo.Items.Contains(savedValue) Then
            cbo.SelectedItem = savedValue
        Else
            ' Index 0 is the none entry added above.
            cbo.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Maps the none entry, compared by its current localized text, and an empty selection to an
    ''' empty string, which is what a cleared slot is saved as.
    ''' </summary>
    Private Function SelectedBannerFile(cbo As ComboBox) As String
        Dim v As String = TryCast(cbo.SelectedItem, String)
        If String.IsNullOrEmpty(v) OrElse
           v = MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_BannerNone") Then Return ""
        Return v
    End Function

    ''' <summary>
    ''' Saves the typed folder and the four selections; the folder is stored as typed even if it
    ''' does not exist on disk.
    ''' </summary>
    Private Sub OnSaveBanners(sender As Object, e As EventArgs)
        AppSettings.SaveReportBannersBasePath(_txtReportBanners.Text.Trim())
        AppSettings.SaveReportBannerSelection(
            SelectedBannerFile(_cboTopBanner),
            SelectedBannerFile(_cboBottomBanner),
            SelectedBannerFile(_cboBannerPgIni),
            SelectedBannerFile(_cboFirma))
        _lblStatus.Text = MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_BannersSaved")
    End Sub

    ' ══════════════════════════════════════════════════════════════════════════
    '   LANGUAGE BLOCK
    ' ══════════════════════════════════════════════════════════════════════════
    Private Function BuildLanguageBlock(startY As Integer, x As Integer,
                                       columnWidth As Integer) As Integer
        ' Lays out the section title, label and combo, then returns y below the combo row.
        Dim y = startY
        AddSectionLabel(MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_SectionLanguage"), x, y) : y += ColGap
        AddLabel(MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_LabelLanguage"), x, y) : y += 18

        _cboLanguage = New ComboBox With {
            .Location      = New Point(x, y),
            .Width         = 200,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .BackColor     = BgCtrl,
            .ForeColor     = FgMain
        }
        _cboLanguage.Items.AddRange({
            MiniCAD.Localization.Loc.T("Lang_Italian"),
            MiniCAD.Localization.Loc.T("Lang_English"),
            MiniCAD.Localization.Loc.T("Lang_German"),
            MiniCAD.Localization.Loc.T("Lang_Spanish")
        })

        ' Select current language
        Dim curLang = AppSettings.UILanguage
        ' An unset language falls back to "it"; a stored code not in _languageCodes gives IndexOf
        ' = -1 and the first item is selected.
        If String.IsNullOrEmpty(curLang) Then curLang = "it"
        Dim idx = Array.IndexOf(_languageCodes, curLang)
        _cboLanguage.SelectedIndex = If(idx >= 0, idx, 0)
        Controls.Add(_cboLanguage)

        ' Attached after the initial SelectedIndex so building the dialog does not re-save the
        ' language.
        AddHandler _cboLanguage.SelectedIndexChanged,
            Sub()
                Dim code = _languageCodes(_cboLanguage.SelectedIndex)
                ' The language is persisted at once, without waiting for Confirm All.
                AppSettings.SaveUILanguage(code)
                ' Apply culture for new forms; existing forms keep the old strings
                ' until next app start.
                Try
                    ' Any failure creating or applying the culture is swallowed; the code is
                    ' already saved by then.
                    Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo(code)
                Catch
                End Try
                _lblStatus.Text = MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_LanguageRestartNotice")
            End Sub

        y += 30
        Return y
    End Function

    ' ══════════════════════════════════════════════════════════════════════════
    '   CONFIRM ALL HANDLER
    ' ══════════════════════════════════════════════════════════════════════════
    Private Sub OnConfirmAll(sender As Object, e As EventArgs)
        ' 1) Commit Database section (profile + conn-string)
        _commitDb.Invoke()

        ' 2) Commit ASofferte Database section
        _commitAsOfferte.Invoke()

        ' 3) Commit Folders section
        AppSettings.SaveBlocksBasePath(_txtBlocks.Text.Trim())
        ' These six folder saves repeat OnSaveFolders, and the banner saves below repeat
        ' OnSaveBanners, so a new folder or banner field must be added in both places.
        AppSettings.SaveBlocks3DBasePath(_txtBlocks3D.Text.Trim())
        AppSettings.SaveImagesBasePath(_txtImages.Text.Trim())
        AppSettings.SaveCartigliBasePath(_txtCartigli.Text.Trim())
        AppSettings.SaveSchedeTecnicheBasePath(_txtSchedeTecniche.Text.Trim())
        AppSettings.SaveSimboliEsecutiviBasePath(_txtSimboliEsecutivi.Text.Trim())

        ' 4) Commit Report Banners path and currently selected banners
        AppSettings.SaveReportBannersBasePath(_txtReportBanners.Text.Trim())
        AppSettings.SaveReportBannerSelection(
            SelectedBannerFile(_cboTopBanner),
            SelectedBannerFile(_cboBottomBanner),
            SelectedBannerFile(_cboBannerPgIni),
            SelectedBannerFile(_cboFirma))

        ' Shown once every call above has returned; a commit delegate with an empty profile name
        ' skips its section silently, and this message still appears.
        _lblStatus.Text = MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_AllConfirmed")
    End Sub

    ' ══════════════════════════════════════════════════════════════════════════
    '   CONNECTION BLOCK  (generic - used for both Database and ASofferte)
    ' ══════════════════════════════════════════════════════════════════════════
    Private Function BuildConnectionBlock(startY              As Integer,
                                          x                   As Integer,
                                          columnWidth          As Integer,
                                          title                As String,
                                          ByRef cbo            As ComboBox,
                                          ByRef txt            As TextBox,
                                          ByRef commit         As Action,
                                          getProfiles          As Func(Of IReadOnlyList(Of ConnectionProfile)),
                                          getActiveName        As Func(Of String),
                                          activate             As Action(Of String),
                                          save                 As Action(Of String, String),
                                          delete               As Action(Of String),
                                          Optional supportsApiMode As Boolean = False,
                                          Optional saveApi     As Action(Of String, String) = Nothing,
                                          Optional ByRef chkApiOut As CheckBox = Nothing) As Integer
        ' Builds a profile name combo with Save and Delete buttons, an optional API checkbox, the
        ' connection text box and a SQL browse button, wires their handlers, fills them from
        ' AppSettings and returns y below the block.
        Dim y = startY
        AddSectionLabel(title, x, y) : y += ColGap

        AddLabel(MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_LabelProfileName"), x, y) : y += 18

        Const btnW = 70
        Const gap  = 6

        ' With a 400 column: editW = 400 - 8 - 70 - 6 - 70 = 246; Save starts at x + 254 and
        ' Delete at x + 330, so Delete ends at x + 400.
        Dim editW = columnWidth - 8 - btnW - gap - btnW

        ' DropDown style lets the user type a name not in the list, which the Save button turns
        ' into a new profile.
        cbo = New ComboBox With {
            .Location      = New Point(x, y),
            .Width         = editW,
            .DropDownStyle = ComboBoxStyle.DropDown,
            .BackColor     = BgCtrl,
            .ForeColor     = FgMain
        }
        Controls.Add(cbo)

        Dim btnSaveProfile As New Button With {
            .Text      = MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_BtnSaveProfile"),
            .Location  = New Point(x + editW + 8, y - 1),
            .Width     = btnW, .Height = ColGap,
            .BackColor = AccentBlue, .ForeColor = FgMain,
            .FlatStyle = FlatStyle.Flat
        }
        Dim btnDeleteProfile As New Button With {
            .Text      = MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_BtnDeleteProfile"),
            .Location  = New Point(x + editW + 8 + btnW + gap, y - 1),
            .Width     = btnW, .Height = ColGap,
            .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = FgSub,
            .FlatStyle = FlatStyle.Flat
        }
        Controls.Add(btnSaveProfile)
        Controls.Add(btnDeleteProfile)
        y += 30

        ' Only an API-capable block gets a checkbox; chkApiOut passes it, or Nothing, back to the
        ' caller.
        Dim chkApi As CheckBox = Nothing
        If supportsApiMode Then
            chkApi = New CheckBox With {
                .Text      = MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_ChkUseApi"),
                .Location  = New Point(x, y),
                .AutoSize  = True,
                .ForeColor = FgSub
            }
            Controls.Add(chkApi)
            y += 22
        End If
        chkApiOut = chkApi

        Dim lblConn As New Label With {
            .Text      = MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_LabelConnString"),
            .Location  = New Point(x, y),
            .AutoSize  = True,
            .ForeColor = FgSub
        }
        Controls.Add(lblConn)
        y += 18

        txt = MakeTextBox(x, y, columnWidth - 8)
        y += 30

        ' VB lambdas cannot use ByRef parameters, so the new controls are copied into locals that
        ' the handlers below capture.
        Dim profileCombo As ComboBox = cbo
        Dim connBox As TextBox = txt

        Dim btnSqlBrowser As New Button With {
            .Text      = MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_BtnBrowseSql"),
            .Location  = New Point(x, y),
            .Width     = 220, .Height = ColGap,
            .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = FgSub,
            .FlatStyle = FlatStyle.Flat
        }
        AddHandler btnSqlBrowser.Click,
            Sub()
                ' On OK the browser's connection string replaces the box text; nothing is saved
                ' until Save or Confirm All.
                Using dlg As New SqlServerBrowserDialog()
                    If dlg.ShowDialog(Me) = DialogResult.OK Then
                        connBox.Text = dlg.ConnectionString
                        _lblStatus.Text = MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_SqlStringFilled")
                    End If
                End Using
            End Sub
        Controls.Add(btnSqlBrowser)
        y += 34

        ' ── Local helper: show/hide API vs. SQL controls based on checkbox ──────
        Dim applyApiState As Action = Sub()
            ' Does nothing for a block without a checkbox; in API mode it only relabels the field
            ' and hides the SQL browser, and the same text box keeps holding the value.
            If chkApi IsNot Nothing Then
                If chkApi.Checked Then
                    lblConn.Text       = MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_LabelApiUrl")
                    btnSqlBrowser.Visible = False
                Else
                    lblConn.Text       = MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_LabelConnString")
                    btnSqlBrowser.Visible = True
                End If
            End If
        End Sub

        If chkApi IsNot Nothing Then
            AddHandler chkApi.CheckedChanged, Sub() applyApiState()
        End If

        ' ── Local helper: activate selected profile ────────────────────────────
        Dim onProfileSelected As EventHandler = Sub()
            ' Looks up the trimmed combo text; a typed name that matches no profile changes
            ' nothing.
            Dim selName As String = profileCombo.Text.Trim()
            Dim selProf = getProfiles().FirstOrDefault(Function(p) p.Name = selName)
            If selProf IsNot Nothing Then
                If chkApi IsNot Nothing Then chkApi.Checked = selProf.IsApiMode
                ' The box shows the URL or the connection string depending on the profile's mode,
                ' and activate persists the selection immediately.
                connBox.Text = If(selProf.IsApiMode, selProf.ApiBaseUrl, selProf.ConnectionString)
                applyApiState()
                activate(selName)
                _lblStatus.Text = MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_ProfileActivated", selName)
            End If
        End Sub

        ' ── Local helper: reload combo from current AppSettings ───────────────
        Dim reloadProfiles As Action = Sub()
            ' Detached so clearing the items and setting Text cannot trigger activation; removing
            ' first also keeps a single subscription, since the handler is already attached before
            ' the first reload.
            RemoveHandler profileCombo.SelectedIndexChanged, onProfileSelected
            profileCombo.Items.Clear()
            For Each prof In getProfiles()
                profileCombo.Items.Add(prof.Name)
            Next
            Dim active As String = getActiveName()
            profileCombo.Text = active
            Dim activeProf = getProfiles().FirstOrDefault(Function(p) p.Name = active)
            ' With no matching active profile the checkbox is cleared and the box left empty.
            If chkApi IsNot Nothing Then chkApi.Checked = (activeProf IsNot Nothing AndAlso activeProf.IsApiMode)
            connBox.Text = If(activeProf Is Nothing, "",
                          If(activeProf.IsApiMode, activeProf.ApiBaseUrl, activeProf.ConnectionString))
            applyApiState()
            AddHandler profileCombo.SelectedIndexChanged, onProfileSelected
        End Sub

        ' ── Wire combo ────────────────────────────────────────────────────────
        AddHandler cbo.SelectedIndexChanged, onProfileSelected

        ' ── Commit action ─────────────────────────────────────────────────────
        commit = Sub()
            ' An empty name saves nothing and shows no warning, unlike the Save button.
            Dim selName As String = profileCombo.Text.Trim()
            If Not String.IsNullOrEmpty(selName) Then
                If chkApi IsNot Nothing AndAlso chkApi.Checked Then
                    saveApi(selName, connBox.Text.Trim())
                Else
                    save(selName, connBox.Text.Trim())
                End If
                ' Reloading shows what was persisted and reattaches the selection handler.
                reloadProfiles()
            End If
        End Sub

        ' ── Button events ─────────────────────────────────────────────────────
        AddHandler btnSaveProfile.Click,
            Sub()
                ' Follows the same route as the commit delegate but warns on an empty name and
                ' reports the result.
                Dim selName As String = profileCombo.Text.Trim()
                If String.IsNullOrEmpty(selName) Then
                    MessageBox.Show(MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_ProfileNameRequired"),
                        MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_Title"),
                        MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                If chkApi IsNot Nothing AndAlso chkApi.Checked Then
                    saveApi(selName, connBox.Text.Trim())
                Else
                    save(selName, connBox.Text.Trim())
                End If
                reloadProfiles()
                _lblStatus.Text = MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_ProfileSaved", selName)
            End Sub

        AddHandler btnDeleteProfile.Click,
            Sub()
                Dim selName As String = profileCombo.Text.Trim()
                ' An empty name is ignored silently; a named profile is deleted only after the Yes
                ' confirmation.
                If String.IsNullOrEmpty(selName) Then Return
                If MessageBox.Show(
                    MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_ConfirmDeleteProfile", selName),
                    MiniCAD.Localization.Loc.T("Common_Confirmation"),
                    MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    delete(selName)
                    ' Reloading afterwards shows whichever profile AppSettings now reports as
                    ' active.
                    reloadProfiles()
                    _lblStatus.Text = MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_ProfileDeleted", selName)
                End If
            End Sub

        ' ── Populate & apply initial state ────────────────────────────────────
        reloadProfiles()
        ' Returned y lies below the SQL browser button, including the 34-pixel step above.
        Return y
    End Function

    ' ══════════════════════════════════════════════════════════════════════════
    '   API KEY
    ' ══════════════════════════════════════════════════════════════════════════
    Private Sub OnEditApiKey(sender As Object, e As EventArgs)
        ' The dialog is seeded with the current key, and the new key is saved only when it closes
        ' with OK.
        Using dlg As New ApiKeyDialog(AppSettings.OpenAiApiKey)
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                AppSettings.SaveOpenAiApiKey(dlg.ApiKey)
                _lblStatus.Text = MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_ApiKeySaved")
            End If
        End Using
    End Sub

    ' ══════════════════════════════════════════════════════════════════════════
    '   LOAD FROM FILE — reads a settings text file and fills fields
    ' ══════════════════════════════════════════════════════════════════════════
    Private Sub OnLoadFromFile(sender As Object, e As EventArgs)
        Using dlg As New OpenFileDialog() With {
            .Filter = MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_LoadFromFileFilter"),
            .Title  = MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_LoadFromFileTitle")
        }
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                Dim connPrincipale As String = Nothing
                Dim connASofferte  As String = Nothing
                Dim connASofferteApi As String = Nothing
                Dim cartellePaths  As New List(Of String)

                ' Header lines "Principale:", "ASofferte:", "ASofferteApi:" and "Cartelle:" are
                ' matched case-insensitively after trimming; blank lines and any lines before the
                ' first header are skipped.
                Dim currentSection As String = ""
                For Each rawLine In IO.File.ReadAllLines(dlg.FileName)
                    Dim line = rawLine.Trim()
                    If line.Length = 0 Then Continue For

                    If line.Equals("Principale:", StringComparison.OrdinalIgnoreCase) Then
                        currentSection = "principale"
                    ElseIf line.Equals("ASofferte:", StringComparison.OrdinalIgnoreCase) Then
                        currentSection = "asofferte"
                    ElseIf line.Equals("ASofferteApi:", StringComparison.OrdinalIgnoreCase) Then
                        currentSection = "asofferteapi"
                    ElseIf line.Equals("Cartelle:", StringComparison.OrdinalIgnoreCase) Then
                        currentSection = "cartelle"
                    ElseIf currentSection = "principale" Then
                        ' Only the first line of a section is kept: "Principale:" followed by two
                        ' lines uses the first and ignores the second.
                        If connPrincipale Is Nothing Then connPrincipale = line
                    ElseIf currentSection = "asofferte" Then
                        If connASofferte Is Nothing Then connASofferte = line
                    ElseIf currentSection = "asofferteapi" Then
                        If connASofferteApi Is Nothing Then connASofferteApi = line
                    ElseIf currentSection = "cartelle" Then
                        ' At most six lines are kept, in the order 2D blocks, 3D blocks, images,
                        ' Cartigli, SchedeTecniche, SimboliEsecutivi; three lines fill only the
                        ' first three boxes and leave the rest unchanged.
                        If cartellePaths.Count < 6 Then cartellePaths.Add(line)
                    End If
                Next

                ' ── Database (Principale) ──────────────────────────────────────
                If connPrincipale IsNot Nothing Then
                    ' Only fills the fields; the profile name is set before the box, so if it
                    ' matches a listed profile whose selection refills the box, the file's value
                    ' is still written last.
                    _cboDbProfile.Text = "Predefinita"
                    _txtDbConn.Text    = connPrincipale
                End If

                ' ── ASofferte (API mode takes priority if both sections exist) ─
                If connASofferteApi IsNot Nothing Then
                    ' When both ASofferte sections are present, the API one wins.
                    _cboAsProfile.Text = "Predefinita"
                    _txtAsConn.Text    = connASofferteApi
                    ' Setting Checked raises CheckedChanged, which relabels the field and hides or
                    ' shows the SQL browser.
                    If _chkAsApi IsNot Nothing Then _chkAsApi.Checked = True
                ElseIf connASofferte IsNot Nothing Then
                    _cboAsProfile.Text = "Predefinita"
                    _txtAsConn.Text    = connASofferte
                    If _chkAsApi IsNot Nothing Then _chkAsApi.Checked = False
                End If

                ' ── Folders (6 lines: blocks2D, blocks3D, images, cartigli, schede_tecniche, simboli_esecutivi) ──
                If cartellePaths.Count >= 1 Then _txtBlocks.Text           = cartellePaths(0)
                If cartellePaths.Count >= 2 Then _txtBlocks3D.Text         = cartellePaths(1)
                If cartellePaths.Count >= 3 Then _txtImages.Text           = cartellePaths(2)
                If cartellePaths.Count >= 4 Then _txtCartigli.Text           = cartellePaths(3)
                If cartellePaths.Count >= 5 Then _txtSchedeTecniche.Text     = cartellePaths(4)
                If cartellePaths.Count >= 6 Then _txtSimboliEsecutivi.Text   = cartellePaths(5)

                _lblStatus.Text = MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_FieldsPopulated")
            Catch ex As Exception
                ' A failure reading the file shows this message; fields are assigned only after
                ' the whole file is parsed, so such a failure leaves every field unchanged.
                MessageBox.Show(MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_LoadFileError", Environment.NewLine, ex.Message),
                    MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_LoadFileErrorTitle"),
                    MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    ' ── FOLDERS ───────────────────────────────────────────────────────────────
    Private Sub OnSaveFolders(sender As Object, e As EventArgs)
        ' Each path is saved trimmed and as typed, with no check that the folder exists.
        AppSettings.SaveBlocksBasePath(_txtBlocks.Text.Trim())
        AppSettings.SaveBlocks3DBasePath(_txtBlocks3D.Text.Trim())
        AppSettings.SaveImagesBasePath(_txtImages.Text.Trim())
        AppSettings.SaveCartigliBasePath(_txtCartigli.Text.Trim())
        AppSettings.SaveSchedeTecnicheBasePath(_txtSchedeTecniche.Text.Trim())
        AppSettings.SaveSimboliEsecutiviBasePath(_txtSimboliEsecutivi.Text.Trim())
        _lblStatus.Text = MiniCAD.Localization.Loc.T("ApplicationSettingsDialog_FoldersSaved")
    End Sub

    ' ── BROWSE HELPER ─────────────────────────────────────────────────────────
    Private Sub OnBrowse(target As TextBox)
        ' The browser starts at the current text only when it names an existing folder.
        Using dlg As New FolderBrowserDialog() With {
            .SelectedPath = If(IO.Directory.Exists(target.Text), target.Text, "")
        }
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                target.Text = dlg.SelectedPath
            End If
        End Using
    End Sub

    ' ══════════════════════════════════════════════════════════════════════════
    '   LAYOUT HELPERS
    ' ══════════════════════════════════════════════════════════════════════════
    Private Sub AddSectionLabel(caption As String, x As Integer, y As Integer)
        Dim lbl As New Label With {
            .Text      = caption,
            .Location  = New Point(x, y),
            .AutoSize  = True,
            .ForeColor = FgMain,
            .Font      = New Font("Segoe UI", 9, FontStyle.Bold)
        }
        Controls.Add(lbl)
    End Sub

    Private Sub AddLabel(caption As String, x As Integer, y As Integer)
        Dim lbl As New Label With {
            .Text      = caption,
            .Location  = New Point(x, y),
            .AutoSize  = True,
            .ForeColor = FgSub
        }
        Controls.Add(lbl)
    End Sub

    ''' <summary>
    ''' A 1-pixel-high panel in the border colour serves as a horizontal rule.
    ''' </summary>
    Private Sub AddSeparator(x As Integer, y As Integer, lineWidth As Integer)
        Dim pnl As New Panel With {
            .Location  = New Point(x, y),
            .Width     = lineWidth,
            .Height    = 1,
            .BackColor = BorderCol
        }
        Controls.Add(pnl)
    End Sub

    ''' <summary>
    ''' The box is added to Controls here and returned so the caller can keep it in a field.
    ''' </summary>
    Private Function MakeTextBox(x As Integer, y As Integer, boxWidth As Integer) As TextBox
        Dim txt As New TextBox With {
            .Location    = New Point(x, y),
            .Width       = boxWidth,
            .BackColor   = BgCtrl,
            .ForeColor   = FgMain,
            .BorderStyle = BorderStyle.FixedSingle
        }
        Controls.Add(txt)
        Return txt
    End Function

    Private Sub MakeBrowseButton(x As Integer, y As Integer, target As TextBox)
        Dim btn As New Button With {
            .Text      = "...",
            .Location  = New Point(x, y),
            .Width     = 30, .Height = 22,
            .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = FgSub,
            .FlatStyle = FlatStyle.Flat
        }
        ' The closure captures target, so each "..." button fills only its own text box.
        AddHandler btn.Click, Sub(s, e) OnBrowse(target)
        Controls.Add(btn)
    End Sub

End Class

End Namespace
