Imports MiniCAD.Drawing
Imports MiniCAD.Forms
Imports MiniCAD.Localization

''' <summary>The application settings dialog, driven as a user would.</summary>
Public Class SettingsTests
    Inherits IsolatedUserFolder

    ''' <summary>
    ''' xUnit builds a new instance of this class for each test, so every test gets its own dialog,
    ''' shown by the constructor and disposed in Cleanup.
    ''' </summary>
    Private ReadOnly _dialog As New ApplicationSettingsDialog()

    Public Sub New()
        ' The dialog is shown without being run modally, so the constructor returns at once and
        ' each test can drive the open window directly.
        _dialog.Show()
    End Sub

    Protected Overrides Sub Cleanup()
        ' Cleanup runs from the base Dispose, before the per-test user folder is deleted.
        AppSettings.SaveOpenAiApiKey("")
        _dialog.Dispose()
    End Sub

    Private Function Field(Of T)(name As String) As T
        ' A misspelt field name makes the reflection lookup throw, so the test fails instead of
        ' reading a wrong control.
        Return Ui.PrivateField(Of T)(_dialog, name)
    End Function

    <Fact>
    Public Sub Connection_profiles_are_saved_switched_and_deleted()
        Dim profile = Field(Of ComboBox)("_cboDbProfile")
        Dim conn = Field(Of TextBox)("_txtDbConn")
        ' Each pass fills the profile name and connection boxes and presses Save, so two profiles
        ' are stored and the one saved last becomes the active connection string.
        For Each p In {"uno", "due"}
            profile.Text = p
            conn.Text = "Server=" & p
            Ui.Click(_dialog, Loc.T("ApplicationSettingsDialog_BtnSaveProfile"))
        Next
        Assert.Equal("Server=due", AppSettings.DatabaseConnectionString)

        ' Picking a saved profile switches the active connection at once, with no Save press.
        profile.SelectedItem = "uno"
        Assert.Equal("Server=uno", AppSettings.DatabaseConnectionString)

        profile.Text = "due"
        ' The answer is armed before the click because the confirmation box is modal and blocks
        ' the click until a timer tick inside its message loop closes it with Yes.
        Ui.AnswerMessageBox(DialogResult.Yes)
        Ui.Click(_dialog, Loc.T("ApplicationSettingsDialog_BtnDeleteProfile"))
        Assert.Equal({"uno"}, AppSettings.DatabaseConnections.Select(Function(c) c.Name))
    End Sub

    <Fact>
    Public Sub Load_from_file_fills_connections_and_folders_and_the_OpenAI_key_is_saved()
        Dim file = Path.Combine(UserFolder, "impostazioni.txt")
        ' Each section is a header line ending in a colon, followed by its value lines. The two
        ' folder lines land in order in the 2D and 3D block boxes.
        IO.File.WriteAllLines(file, {"Principale:", "Server=db;Database=Catalogo", "ASofferteApi:", "http://127.0.0.1:18733/", "Cartelle:", "/blocchi", "/blocchi3d"})
        ' The file dialog is armed by its title before the handler runs, because the handler waits
        ' in that modal dialog.
        Ui.AnswerFileDialog(file, Loc.T("ApplicationSettingsDialog_LoadFromFileTitle"))
        Ui.CallPrivate(_dialog, "OnLoadFromFile", _dialog, EventArgs.Empty)
        Assert.Equal("Server=db;Database=Catalogo", Field(Of TextBox)("_txtDbConn").Text)
        Assert.Equal("http://127.0.0.1:18733/", Field(Of TextBox)("_txtAsConn").Text)
        ' A value under the API section also ticks the checkbox beside it.
        Assert.True(Field(Of CheckBox)("_chkAsApi").Checked)
        Assert.Equal({"/blocchi", "/blocchi3d"}, {Field(Of TextBox)("_txtBlocks").Text, Field(Of TextBox)("_txtBlocks3D").Text})

        ' The key dialog is armed before OnEditApiKey opens it modally. Pressing OK stores the key
        ' in the settings straight away.
        Ui.WhenShown(Of ApiKeyDialog)(Sub(d)
                                          Ui.Find(Of TextBox)(d).Text = "sk-prova"
                                          Ui.Click(d, Loc.T("Common_OK"))
                                      End Sub)
        Ui.CallPrivate(_dialog, "OnEditApiKey", _dialog, EventArgs.Empty)
        Assert.Equal("sk-prova", AppSettings.OpenAiApiKey)
    End Sub

    <Fact>
    Public Sub Offer_report_banners_are_listed_from_their_folder_and_saved()
        Dim folder = Path.Combine(UserFolder, "banner")
        Directory.CreateDirectory(folder)
        ' Two images and one text file are written, and all three appear in the list that follows.
        For Each name In {"testata.png", "piede.jpg", "note.txt"}
            IO.File.WriteAllBytes(Path.Combine(folder, name), {0})
        Next
        ' Setting the folder text alone refills the banner lists, with no button pressed.
        Field(Of TextBox)("_txtReportBanners").Text = folder
        Dim top = Field(Of ComboBox)("_cboTopBanner")
        Assert.Equal(3, top.Items.Count)
        top.SelectedItem = "testata.png"
        Field(Of ComboBox)("_cboBottomBanner").SelectedItem = "piede.jpg"
        Ui.CallPrivate(_dialog, "OnSaveBanners", _dialog, EventArgs.Empty)

        Assert.Equal(folder, AppSettings.ReportBannersBasePath)
        Assert.Equal({"testata.png", "piede.jpg"}, {AppSettings.ReportBannerTopBanner, AppSettings.ReportBannerBottomBanner})
    End Sub

    <Fact>
    Public Sub The_UI_language_picks_the_texts()
        ' Picking a language changes this thread's UI culture, which later tests on the same
        ' thread would otherwise inherit.
        Dim previous = Threading.Thread.CurrentThread.CurrentUICulture
        Try
            Dim language = Field(Of ComboBox)("_cboLanguage")
            Dim menus As New List(Of String)
            ' Italian is the language the dialog starts on, so it is picked last.
            For Each index In {1, 2, 3, 0}
                ' The texts asserted below show that indexes 1, 2, 3 and 0 pick English, German,
                ' Spanish and Italian.
                language.SelectedIndex = index
                menus.Add(Loc.T("MainForm_Menu_View"))
            Next
            Assert.Equal({"View", "Ansicht", "Ver", "Visualizza"}, menus)
            ' The language picked last is the one kept in the settings.
            Assert.Equal("it", AppSettings.UILanguage)
        Finally
            Threading.Thread.CurrentThread.CurrentUICulture = previous
        End Try
    End Sub
End Class
