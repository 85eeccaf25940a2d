Imports System.IO.Compression
Imports MiniCAD.Drawing
Imports MiniCAD.Forms
Imports MiniCAD.Localization
Imports MiniCAD.Updates

''' <summary>
''' Each test serves an update feed from a folder under the isolated user folder through a local
''' server, and reads what the program shows or writes.
''' </summary>
Public Class UpdateTests
    Inherits IsolatedUserFolder

    ''' <summary>
    ''' Publish writes the feed here, and the folder is passed to the server as its argument.
    ''' Because it sits under UserFolder, it goes away with the test's folder.
    ''' </summary>
    Private ReadOnly _served As String = Path.Combine(UserFolder, "served")

    Public Sub New()
        Directory.CreateDirectory(_served)
        ' Data-folder lookups that follow XDG_DATA_HOME land inside the isolated folder, so files
        ' written during the update steps stay out of the real user profile.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(UserFolder, "local"))
    End Sub

    Protected Overrides Sub Cleanup()
        ' The folder is deleted with the test's; later file dialogs keep their recent files in the default one.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Nothing)
    End Sub

    ''' <summary>
    ''' Writes version.json and a matching package. For "99.1.0", the fileName is
    ''' "MiniCAD-99.1.0.zip", and that zip holds one entry, MiniCAD.exe.config, containing
    ''' "&lt;configuration/&gt;". The staging test later checks for exactly that text.
    ''' </summary>
    Private Sub Publish(version As String)
        File.WriteAllText(Path.Combine(_served, "version.json"), "{""version"":""" & version & """,""fileName"":""MiniCAD-" & version & ".zip"",""releaseNotes"":""Nuove quote""}")
        Using zip = ZipFile.Open(Path.Combine(_served, "MiniCAD-" & version & ".zip"), ZipArchiveMode.Create)
            Using w As New StreamWriter(zip.CreateEntry("MiniCAD.exe.config").Open())
                w.Write("<configuration/>")
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub A_newer_version_is_shown_and_its_package_is_downloaded_and_staged()
        Publish("99.1.0")
        Using server As New StandInServer("updates", $"""{_served}""")
            Ui.WriteUserSettings($"<Updates><BaseUrl>{server.BaseUrl}update/</BaseUrl></Updates>")
            Dim header As String = Nothing
            ' The handler is registered before CheckNow because the form appears during the check.
            ' It captures the header found by its localized text and clicks "Later" so the form is
            ' dismissed and CheckNow can finish.
            Ui.WhenShown(Of UpdateNotifyForm)(Sub(f)
                                                  header = Ui.Find(Of Label)(f, Loc.T("UpdateNotifyForm_Header", "99.1.0"))?.Text
                                                  Ui.Click(f, Loc.T("UpdateNotifyForm_Btn_Later"))
                                              End Sub)
            Using owner As New Form()
                UpdateChecker.CheckNow(owner)
            End Using
            Assert.Equal(Loc.T("UpdateNotifyForm_Header", "99.1.0"), header)

            ' "Update now" downloads the package and stages its files before handing over to the updater.
            Dim info As New UpdateInfo With {.Version = "99.1.0", .FileName = "MiniCAD-99.1.0.zip"}
            ' The progress callback ignores its messages. The returned path is the folder the
            ' package entries were extracted to.
            Dim staged = UpdateApplier.DownloadAndStage(info, Sub(msg) Return)
            Assert.Equal("<configuration/>", File.ReadAllText(Path.Combine(staged, "MiniCAD.exe.config")))
        End Using
    End Sub

    <Fact>
    Public Sub The_updater_waits_for_the_program_copies_the_staged_files_and_starts_it_again()
        Dim staged = Path.Combine(UserFolder, "staged")
        ' The "de" subfolder checks that nested folders are copied too. The program folder starts
        ' with an "<old/>" config so a premature copy would be visible.
        Directory.CreateDirectory(Path.Combine(staged, "de"))
        File.WriteAllText(Path.Combine(staged, "MiniCAD.exe.config"), "<configuration/>")
        File.WriteAllText(Path.Combine(staged, "de", "Leggimi.txt"), "Neu")
        Dim program = Path.Combine(UserFolder, "program")
        Directory.CreateDirectory(program)
        File.WriteAllText(Path.Combine(program, "MiniCAD.exe.config"), "<old/>")
        ' The "program" started again leaves a mark; the pid is one of a process that ends a moment later.
        Dim restart = Path.Combine(program, "restart.sh")
        File.WriteAllText(restart, "#!/bin/sh" & vbLf & "touch """ & Path.Combine(program, "restarted") & """" & vbLf)
        ' The script must be executable because the updater is given its path to start the program
        ' again.
        Process.Start("chmod", "+x """ & restart & """").WaitForExit()
        ' This process only supplies a pid that stays alive for about three seconds, long enough
        ' to see the updater waiting.
        Dim running = Process.Start("sleep", "3")
        Dim updater = Path.Combine(Ui.RepoRoot(), "002_MiniCAD", "src", "bin", "Debug", "net48", "MiniCAD.Updater.exe")

        ' Argument order is staged folder, program folder, restart command, then the pid to wait
        ' for. The updater is run under mono from the repository's build output.
        Using p = Process.Start("mono", $"""{updater}"" ""{staged}"" ""{program}"" ""{restart}"" {running.Id}")
            ' Nothing is copied while the program is still running.
            Do
                ' The file is read before HasExited is checked, so every asserted read is known to
                ' have happened while the process was still running.
                Dim current = File.ReadAllText(Path.Combine(program, "MiniCAD.exe.config"))
                If running.HasExited Then Exit Do
                Assert.Equal("<old/>", current)
                Threading.Thread.Sleep(100)
            Loop
            ' The updater has 20 seconds to finish and must report exit code 0.
            Assert.True(p.WaitForExit(20000))
            Assert.Equal(0, p.ExitCode)
        End Using

        Assert.Equal("<configuration/>", File.ReadAllText(Path.Combine(program, "MiniCAD.exe.config")))
        Assert.Equal("Neu", File.ReadAllText(Path.Combine(program, "de", "Leggimi.txt")))
        ' The restart script may run after the updater exits, so the marker file is polled instead
        ' of checked once.
        Ui.WaitUntil(Function() File.Exists(Path.Combine(program, "restarted")), 10)
        Assert.True(File.Exists(Path.Combine(program, "restarted")))
    End Sub

    <Fact>
    Public Sub No_newer_version_says_up_to_date_and_no_server_says_the_check_failed()
        ' With 0.0.1 published, the check is expected to find nothing newer and report up to date.
        Publish("0.0.1")
        Dim messages As New List(Of String)
        Using server As New StandInServer("updates", $"""{_served}""")
            Ui.WriteUserSettings($"<Updates><BaseUrl>{server.BaseUrl}</BaseUrl></Updates>")
            ' The answerer is registered before the check and returns a function that yields the
            ' message text it captured. No owner form is passed this time.
            Dim message = Ui.AnswerMessageBox(DialogResult.OK, message:=True)
            UpdateChecker.CheckNow(Nothing)
            messages.Add(message())
        End Using
        ' The server is gone now: the check fails, and the program does not call that up to date.
        Dim again = Ui.AnswerMessageBox(DialogResult.OK, message:=True)
        ' This second check runs after the server has been disposed.
        UpdateChecker.CheckNow(Nothing)
        messages.Add(again())

        Assert.Equal(Loc.T("UpdateChecker_Msg_UpToDate"), messages(0))
        ' Only the failure case's difference from "up to date" is asserted, not its exact wording.
        Assert.NotNull(messages(1))
        Assert.NotEqual(Loc.T("UpdateChecker_Msg_UpToDate"), messages(1))
    End Sub
End Class

''' <summary>AI rendering through its own form, on the images stand-in.</summary>
Public Class AIRenderingTests
    Inherits IsolatedUserFolder

    Private ReadOnly _server As New StandInServer("openai")
    Private ReadOnly _photo As String = Path.Combine(UserFolder, "cucina.png")

    Public Sub New()
        ' The OpenAI base URL points at the local server's v1 path, so requests never leave the
        ' machine.
        Ui.WriteUserSettings($"<OpenAI><BaseUrl>{_server.BaseUrl}v1</BaseUrl></OpenAI>")
        ' The photo is a blank 64×48 bitmap; only its existence as an image file matters here.
        Using bmp As New Bitmap(64, 48)
            bmp.Save(_photo)
        End Using
    End Sub

    Protected Overrides Sub Cleanup()
        ' The key is cleared so a key saved by one test is not seen by the next.
        AppSettings.SaveOpenAiApiKey("")
        _server.Dispose()
    End Sub

    <Fact>
    Public Sub The_rendering_form_shows_the_generated_image()
        AppSettings.SaveOpenAiApiKey("chiave")

        Using form As New AIRenderingForm({_photo}, "cucina moderna")
            form.Show()
            Ui.Click(form, Loc.T("AIRenderingForm_Btn_Genera"))
            Dim result = Ui.Find(Of PictureBox)(form)
            ' Generation finishes asynchronously, so the picture box is polled until an image
            ' arrives, which is expected to be at least 1024 pixels wide.
            Ui.WaitUntil(Function() result.Image IsNot Nothing, 60)
            Assert.NotNull(result.Image)
            Assert.True(result.Image.Width >= 1024)
        End Using
    End Sub

    <Fact>
    Public Sub Server_errors_and_missing_images_reach_the_caller()
        ' GetAwaiter().GetResult() rethrows the task's own exception instead of an
        ' AggregateException. An empty key must fail with a message naming the API key, and an
        ' empty image list must fail with ArgumentException.
        Dim refused = Assert.ThrowsAny(Of Exception)(Sub() Call New OpenAIImage("").GenerateRenderingAsync("cucina", {_photo}).GetAwaiter().GetResult())
        Assert.Contains("API key", refused.Message)
        Assert.Throws(Of ArgumentException)(Sub() Call New OpenAIImage("chiave").GenerateRenderingAsync("cucina", New String() {}).GetAwaiter().GetResult())
    End Sub
End Class

''' <summary>AI photo-real: the picked articles are rendered in 3D and handed to the rendering form.</summary>
Public Class AIPhotoRealTests
    Inherits IsolatedUserFolder

    <Fact>
    Public Sub The_picked_articles_are_rendered_and_handed_to_the_rendering_form()
        ' The article's 3D file: one vertical face, written as the DXF text the converter stand-in keeps under a .dwg name.
        Dim file3D = Path.Combine(UserFolder, "B3D_FRY.dwg")
        ' In DXF group codes, 10/20/30 through 13/23/33 are the four corners: (0,0,0), (600,0,0),
        ' (600,0,900), (0,0,900). Together they form a face 600 wide and 900 tall in the XZ plane.
        File.WriteAllText(file3D, String.Join(vbLf, {"0", "SECTION", "2", "ENTITIES", "0", "3DFACE", "8", "0",
            "10", "0", "20", "0", "30", "0", "11", "600", "21", "0", "31", "0", "12", "600", "22", "0", "32", "900", "13", "0", "23", "0", "33", "900",
            "0", "ENDSEC", "0", "EOF"}))
        Dim canvas As New MiniCAD.Drawing.DrawingCanvas()
        Dim def As New MiniCAD.Entities.BlockDefinition("B2D_FRY")
        def.AddEntity(New MiniCAD.Entities.LineEntity(New PointF(0, 0), New PointF(600, 0)))
        ' The reference sits at (1000,1000) on layer 2D-WIRE. Its second attribute carries the
        ' path of the 3D file written above.
        canvas.Document.AddEntity(New MiniCAD.Entities.BlockReference("B2D_FRY", New PointF(1000, 1000)) With {.Definition = def, .Layer = "2D-WIRE", .Attributes = {"FRY-40", file3D, "", "", ""}})

        Dim images As New List(Of String)
        ' The handler records the listed images as strings and closes the form so the command can
        ' return.
        Ui.WhenShown(Of AIRenderingForm)(Sub(f)
                                              images.AddRange(Ui.Find(Of ListBox)(f).Items.Cast(Of Object)().Select(Function(i) i.ToString()))
                                              f.Close()
                                          End Sub)
        ' The 3000×3000 rectangle from the origin encloses the reference at (1000,1000).
        MiniCAD.Commands.AIPhotoRealCommand.Run(canvas, New RectangleF(0, 0, 3000, 3000), Nothing)

        ' Single requires exactly one rendered image.
        Using png = Image.FromFile(images.Single())
            Assert.True(png.Width > 100)
        End Using
    End Sub
End Class
