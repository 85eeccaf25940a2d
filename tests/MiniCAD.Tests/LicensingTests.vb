Imports System.Globalization
Imports System.Xml.Linq
Imports MiniCAD.Forms
Imports MiniCAD.Licensing
Imports MiniCAD.Localization
Imports MiniCADLicensing

''' <summary>
''' Each test reads and writes demo.xml and license.xml under MiniCADFolder, which comes from
''' IsolatedUserFolder.
''' </summary>
Public Class LicensingTests
    Inherits IsolatedUserFolder

    ''' <summary>
    ''' Only the FirstStart date is written, in invariant yyyy-MM-dd form, so a test can set the
    ''' first start any number of days back or ahead; CreateDirectory runs first because the folder
    ''' may not exist yet.
    ''' </summary>
    Private Sub WriteDemoStart(day As Date)
        Directory.CreateDirectory(MiniCADFolder)
        Call New XElement("Demo", New XElement("FirstStart", day.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))).Save(Path.Combine(MiniCADFolder, "demo.xml"))
    End Sub

    <Fact>
    Public Sub Demo_button_starts_demo_mode_with_the_full_trial()
        ' The form appears inside EnsureLicenseValid, so what it should do is arranged before that
        ' call.
        Ui.WhenShown(Of LicenseActivationForm)(Sub(f) Ui.Click(f, Loc.T("LicenseActivationForm_Btn_Demo")))

        Assert.True(LicenseGate.EnsureLicenseValid())

        Assert.True(LicenseGate.IsDemoMode)
        Assert.Null(LicenseGate.CurrentLicense)
        ' A demo started now has used no days, so all TrialDays remain.
        Assert.Equal(DemoManager.TrialDays, DemoManager.DaysRemaining())
        Assert.True(File.Exists(Path.Combine(MiniCADFolder, "demo.xml")))
    End Sub

    <Fact>
    Public Sub Licence_strings_are_refused_and_exit_ends_the_program()
        Dim errors As New List(Of String)
        Ui.WhenShown(Of LicenseActivationForm)(
            Sub(f)
                Dim box = Ui.Find(Of TextBox)(f)
                ' The error label is recognised by its Firebrick text colour; the first such label
                ' is taken.
                Dim errLabel = f.Controls.OfType(Of Label)().First(Function(l) l.ForeColor = Color.Firebrick)
                ' The first attempt is with an empty box, which gives the Empty error.
                Ui.Click(f, Loc.T("LicenseActivationForm_Btn_Attiva"))
                errors.Add(errLabel.Text)
                ' Base64 text of a JSON object holding only a customer code; it decodes, but it is
                ' refused as invalid like plain text.
                box.Text = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("{""CodiceCliente"":""000001""}"))
                Ui.Click(f, Loc.T("LicenseActivationForm_Btn_Attiva"))
                errors.Add(errLabel.Text)
                box.Text = "not a licence"
                Ui.Click(f, Loc.T("LicenseActivationForm_Btn_Attiva"))
                errors.Add(errLabel.Text)
                ' Exit closes the form without a licence, so EnsureLicenseValid returns False.
                Ui.Click(f, Loc.T("LicenseActivationForm_Btn_Esci"))
            End Sub)

        Assert.False(LicenseGate.EnsureLicenseValid())

        Assert.Equal({Loc.T("LicenseActivationForm_Err_Empty"), Loc.T("LicenseActivationForm_Err_Invalid"), Loc.T("LicenseActivationForm_Err_Invalid")}, errors)
        ' None of the three refused attempts leaves a license.xml behind.
        Assert.False(File.Exists(Path.Combine(MiniCADFolder, "license.xml")))
    End Sub

    <Fact>
    Public Sub A_stored_licence_is_checked_again_and_the_form_is_shown()
        ' A licence stored with a payload that fails the gate's check, so the activation form
        ' comes up again.
        LicenseStorage.SaveLicense("c3RvcmVk", DateTime.Now, "Cliente", Date.Today.AddYears(1), 5, True, True, True, False)
        Dim shown = False
        Ui.WhenShown(Of LicenseActivationForm)(Sub(f)
                                                   shown = True
                                                   Ui.Click(f, Loc.T("LicenseActivationForm_Btn_Esci"))
                                               End Sub)

        Assert.False(LicenseGate.EnsureLicenseValid())
        Assert.True(shown)
    End Sub

    <Fact>
    Public Sub Trial_days_count_down_from_the_first_start_and_expire()
        WriteDemoStart(Date.Today.AddDays(-10))
        ' A first start 10 days back leaves TrialDays - 10 days, and the demo is still available.
        Assert.Equal(DemoManager.TrialDays - 10, DemoManager.DaysRemaining())
        Assert.True(DemoManager.IsDemoAvailable())

        ' A later demo start keeps the first date.
        DemoManager.StartDemo()
        Assert.Equal(DemoManager.TrialDays - 10, DemoManager.DaysRemaining())

        ' Exactly TrialDays back is the boundary: no days remain and the demo is no longer
        ' offered.
        WriteDemoStart(Date.Today.AddDays(-DemoManager.TrialDays))
        Assert.Equal(0, DemoManager.DaysRemaining())
        Assert.False(DemoManager.IsDemoAvailable())

        ' A start date in the future (clock turned back) gives no days either.
        WriteDemoStart(Date.Today.AddDays(3))
        Assert.Equal(0, DemoManager.DaysRemaining())
    End Sub

    <Fact>
    Public Sub An_expired_trial_disables_the_demo_button()
        ' One day past the end of the trial, the form shows the demo button disabled.
        WriteDemoStart(Date.Today.AddDays(-DemoManager.TrialDays - 1))
        Dim demoEnabled = True
        Ui.WhenShown(Of LicenseActivationForm)(Sub(f)
                                                   demoEnabled = Ui.Find(Of Button)(f, Loc.T("LicenseActivationForm_Btn_Demo")).Enabled
                                                   Ui.Click(f, Loc.T("LicenseActivationForm_Btn_Esci"))
                                               End Sub)

        Assert.False(LicenseGate.EnsureLicenseValid())
        Assert.False(demoEnabled)
    End Sub
End Class

''' <summary>Seats of a licence database ("[TableName]_Sessioni") on the SQL Server stand-in, behind the gate.</summary>
Public Class LicenceSeatTests
    Inherits IsolatedUserFolder

    ''' <summary>
    ''' Each test instance starts its own server on a fresh temp path; the quotes keep that path
    ''' together as one argument.
    ''' </summary>
    Private ReadOnly _server As New StandInServer("sqlserver", $"""{Path.Combine(Path.GetTempPath(), "minicad-sql-" & Guid.NewGuid().ToString("N"))}""")

    ''' <summary>
    ''' The seat is released while the server is still running, then the server is disposed.
    ''' </summary>
    Protected Overrides Sub Cleanup()
        LicenseSessionManager.ReleaseSeat()
        _server.Dispose()
    End Sub

    <Fact>
    Public Sub One_licence_gives_one_seat_until_it_is_released_and_stale_seats_are_purged()
        ' With pooling off, each SqlConnection opens and closes its own connection to the server.
        Dim cs = $"Server=127.0.0.1,{_server.Port};Database=Licenze;User Id=minicad;Password=minicad;Pooling=false"
        ' NumeroLicenze = 1 allows a single seat for this customer.
        Dim payload As New LicensePayload With {.ConnectionString = cs, .TableName = "Licenze", .CodiceCliente = "000042", .NumeroLicenze = 1}

        ' The first start shows no message; the box answered here is the second start's.
        Dim message = Ui.AnswerMessageBox(DialogResult.OK)
        Assert.True(LicenseSessionManager.TryAcquireSeat(payload))
        ' The one seat is already held, so a second start is refused and shows the session box.
        Assert.False(LicenseSessionManager.TryAcquireSeat(payload))
        Assert.Equal(Loc.T("LicenseSession_Title"), message())

        LicenseSessionManager.ReleaseSeat()
        ' After the release, the same licence gets its seat back.
        Assert.True(LicenseSessionManager.TryAcquireSeat(payload))

        ' A seat whose heartbeat is older than the stale limit is purged by the next start.
        Using conn As New SqlClient.SqlConnection(cs), cmd As New SqlClient.SqlCommand("UPDATE [Licenze_Sessioni] SET LastHeartbeat = @old", conn)
            conn.Open()
            cmd.Parameters.AddWithValue("@old", DateTime.Now.AddHours(-1))
            cmd.ExecuteNonQuery()
        End Using
        Assert.True(LicenseSessionManager.TryAcquireSeat(payload))
        ' A second licence's table in the same database gets its own index.
        Assert.True(LicenseSessionManager.TryAcquireSeat(New LicensePayload With {.ConnectionString = cs, .TableName = "Altre", .CodiceCliente = "000043", .NumeroLicenze = 1}))
    End Sub
End Class


''' <summary>What the main window and the notices do with a verified licence's own data, behind the gate.</summary>
Public Class LicenceDataTests
    Inherits IsolatedUserFolder

    ''' <summary>
    ''' A separate server per test instance, set up as in LicenceSeatTests.
    ''' </summary>
    Private ReadOnly _server As New StandInServer("sqlserver", $"""{Path.Combine(Path.GetTempPath(), "minicad-sql-" & Guid.NewGuid().ToString("N"))}""")

    Protected Overrides Sub Cleanup()
        LicenseGate.CurrentLicense = Nothing
        ' The notices end with the window, as when the program ends; the next window starts them again.
        AvvisiManager.StopPolling()
        ' The flag is private and Shared, so it is cleared through reflection with Nothing as the
        ' target.
        GetType(AvvisiManager).GetField("_started", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).SetValue(Nothing, False)
        _server.Dispose()
    End Sub

    <Fact>
    Public Sub Module_flags_hide_the_offers_parts_and_the_toolbar_shows_company_and_expiry()
        ' Outside demo mode, the window follows the flags and data of CurrentLicense.
        LicenseGate.IsDemoMode = False
        ' All three offer modules are switched off in the licence.
        LicenseGate.CurrentLicense = New LicensePayload With {.RagioneSociale = "Ristorante Sole", .DataFineLicenza = New Date(2027, 6, 30),
            .ModuloOfferteMenu = False, .ModuloStampaOfferta = False, .ModuloGraficoASOfferte = False}
        MiniCAD.Drawing.AppSettings.SuppressNoOpenAiKeyWarning = True
        Using main = MainForm.Instance
            main.Show()
            ' Reads a private instance field of MainForm by name; if a field is renamed, GetField
            ' returns Nothing and the call throws.
            Dim field = Function(name As String) GetType(MainForm).GetField(name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(main)

            ' Available is checked rather than Visible, because a ToolStripItem's Visible is also
            ' False while its parent is not shown.
            Assert.False(DirectCast(field("_mnuOfferte"), ToolStripMenuItem).Available)
            Assert.False(DirectCast(field("_leftPanel"), Control).Visible)
            Dim label = DirectCast(field("_lblLicense"), Control).Text
            Assert.Contains("Ristorante Sole", label)
            ' The expiry is expected as day/month/year with slashes.
            Assert.Contains("30/06/2027", label)
        End Using
    End Sub

    <Fact>
    Public Sub Notices_from_the_licence_database_are_shown_and_marked_read()
        Dim cs = $"Server=127.0.0.1,{_server.Port};Database=Licenze;User Id=minicad;Password=minicad;Pooling=false"
        Using conn As New SqlClient.SqlConnection(cs)
            conn.Open()
            ' The three tables carry the licence's TableName prefix: notices, their recipients per
            ' customer, and read records per customer, machine and user.
            For Each ddl In {"CREATE TABLE [Licenze_Avvisi] (AvvisoId UNIQUEIDENTIFIER PRIMARY KEY, Messaggio NVARCHAR(MAX), DataCreazione DATETIME, TuttiIClienti BIT)",
                             "CREATE TABLE [Licenze_AvvisiDestinatari] (AvvisoId UNIQUEIDENTIFIER, CodiceCliente NCHAR(6))",
                             "CREATE TABLE [Licenze_AvvisiLetture] (AvvisoId UNIQUEIDENTIFIER, CodiceCliente NCHAR(6), MachineName NVARCHAR(100), UserName NVARCHAR(100), DataLettura DATETIME)"}
                Using cmd As New SqlClient.SqlCommand(ddl, conn)
                    cmd.ExecuteNonQuery()
                End Using
            Next
            ' The last value fills TuttiIClienti; no recipient row is added, so customer 000042
            ' gets the notice through that column alone.
            Using cmd As New SqlClient.SqlCommand("INSERT INTO [Licenze_Avvisi] VALUES (@id, 'Nuovo listino', @d, 1)", conn)
                cmd.Parameters.AddWithValue("@id", Guid.NewGuid())
                cmd.Parameters.AddWithValue("@d", DateTime.Now)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        LicenseGate.IsDemoMode = False
        LicenseGate.CurrentLicense = New LicensePayload With {.ConnectionString = cs, .TableName = "Licenze", .CodiceCliente = "000042"}
        MiniCAD.Drawing.AppSettings.SuppressNoOpenAiKeyWarning = True
        Dim shown As String = Nothing
        ' Ticking the box before Close is what marks the notice read, so Pending falls to 0 only
        ' after this runs.
        Ui.WhenShown(Of AvvisoForm)(Sub(f)
                                        shown = Ui.Find(Of TextBox)(f).Text
                                        Ui.Find(Of CheckBox)(f).Checked = True
                                        Ui.Click(f, Loc.T("Common_Close"))
                                    End Sub)

        ' The main window starts the notices; the first poll comes 15 s after the start. A notice
        ' shows only while MiniCAD has the focus, which a window manager gives it.
        Dim wm = Process.Start(New ProcessStartInfo("openbox") With {.UseShellExecute = False, .RedirectStandardError = True})
        Try
            Using main = MainForm.Instance
                main.Show()
                ' Whenever no form is active, the main window is activated again so the notice can
                ' appear; the wait ends once nothing is pending, with 40 passed as its limit.
                Ui.WaitUntil(Function()
                                 If Form.ActiveForm Is Nothing Then main.Activate()
                                 Return Pending(cs) = 0
                             End Function, 40)
            End Using
        Finally
            wm.Kill()
        End Try

        Assert.Equal("Nuovo listino", shown)
        Assert.Equal(0, Pending(cs))
    End Sub

    ''' <summary>Notices not yet marked read by this customer.</summary>
    Private Shared Function Pending(cs As String) As Integer
        ' Counts the notices still pending for customer 000042 on this machine and user, the same
        ' identity the form marks as read.
        Return AvvisoClient.FetchPendingForClient(cs, "Licenze", "000042", Environment.MachineName, Environment.UserName).Count
    End Function
End Class
