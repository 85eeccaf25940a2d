' Sets the UI culture, then runs the startup sequence: license check, DWG converter installer,
' splash, first-run settings and either the standalone offer manager or the startup chooser. Any
' step can return False from OnInitialize, which ends the application before the main form opens.
' The startup chooser hands a chosen project path to the main form through a shared field.
' Shutdown releases the license seat and stops the background pollers.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.IO
Imports System.Threading

Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' Languages accepted from the system culture; Italian is the fallback.
        ''' </summary>
        Private Shared ReadOnly SupportedUILanguages As String() = {"it", "en", "de", "es"}

        ''' <summary>
        ''' A saved UILanguage wins. Otherwise the system's two-letter code is used if listed, e.g.
        ''' "de-CH" gives "de" and "fr-FR" falls back to "it".
        ''' </summary>
        Private Sub ApplyUILanguage()
            Dim language As String = Global.MiniCAD.Drawing.AppSettings.UILanguage
            If String.IsNullOrEmpty(language) Then
                Dim systemLanguage As String = Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName.ToLowerInvariant()
                language = If(Array.IndexOf(SupportedUILanguages, systemLanguage) >= 0, systemLanguage, "it")
            End If
            Try
                Thread.CurrentThread.CurrentUICulture = New CultureInfo(language)
            Catch ex As Exception
                Thread.CurrentThread.CurrentUICulture = New CultureInfo("it")
            End Try
        End Sub

        Protected Overrides Function OnInitialize(commandLineArgs As ReadOnlyCollection(Of String)) As Boolean
            ' Runs first so every form created below loads resources for the chosen culture.
            ApplyUILanguage()

            ' AndAlso short-circuits: when the bypass reports active, license validation is not
            ' run at all.
            If Not Global.MiniCAD.Licensing.LicenseBypass.IsHotkeyBypassActive() AndAlso Not Global.MiniCAD.Licensing.LicenseGate.EnsureLicenseValid() Then
                Return False
            End If

            EnsureOdaInstalled()

            Using splash As New Global.MiniCAD.Forms.SplashForm()
                splash.ShowDialog()
            End Using

            ' Read before the settings dialog can set it, so later forms skip their fade-in on a
            ' first run.
            Dim firstRun As Boolean = Not Global.MiniCAD.Drawing.AppSettings.IsConfigured
            If firstRun Then
                Using settingsDialog As New Global.MiniCAD.Forms.ApplicationSettingsDialog()
                    settingsDialog.Opacity = 0
                    Global.MiniCAD.Forms.FormFadeHelper.FadeIn(settingsDialog, 180)
                    settingsDialog.ShowDialog()
                End Using
            End If

            Dim license As Global.MiniCADLicensing.LicensePayload = Global.MiniCAD.Licensing.LicenseGate.CurrentLicense
            ' With this module, only the offer manager runs and the application ends when it
            ' closes.
            If license IsNot Nothing AndAlso license.ModuloASofferteStandalone Then
                Using offerteManager As New Global.MiniCAD.Forms.OfferteManagerForm()
                    If Not firstRun Then
                        offerteManager.Opacity = 0
                        Global.MiniCAD.Forms.FormFadeHelper.FadeIn(offerteManager, 180)
                    End If
                    offerteManager.ShowDialog()
                End Using
                Return False
            End If

            Using startup As New Global.MiniCAD.Forms.StartupForm()
                If Not firstRun Then
                    startup.Opacity = 0
                    Global.MiniCAD.Forms.FormFadeHelper.FadeIn(startup, 180)
                End If
                startup.ShowDialog()
                If startup.Result = Global.MiniCAD.Forms.StartupForm.StartupResult.Cancel Then
                    Return False
                End If
                ' MainForm reads this path once it opens.
                If startup.Result = Global.MiniCAD.Forms.StartupForm.StartupResult.OpenProject Then
                    Global.MiniCAD.Forms.MainForm.PendingOpenFilePath = startup.SelectedFilePath
                End If
            End Using

            Return MyBase.OnInitialize(commandLineArgs)
        End Function

        Protected Overrides Sub OnShutdown()
            Global.MiniCAD.Licensing.LicenseSessionManager.ReleaseSeat()
            Global.MiniCAD.Licensing.AvvisiManager.StopPolling()
            Global.MiniCAD.Updates.UpdateChecker.StopPolling()
            MyBase.OnShutdown()
        End Sub

        Private Sub EnsureOdaInstalled()
            If Not Global.MiniCAD.DXF.DwgImporter.IsOdaAvailable() Then
                ' The installer must sit beside the executable; if it is absent, nothing happens.
                ' Launch errors are ignored, and WaitForExit holds startup until setup closes.
                Dim setupPath As String = Path.Combine(Global.System.Windows.Forms.Application.StartupPath, "ODA_Setup.msi")
                If File.Exists(setupPath) Then
                    Try
                        Dim startInfo As New ProcessStartInfo(setupPath)
                        startInfo.UseShellExecute = True
                        Using setupProcess As Process = Process.Start(startInfo)
                            setupProcess.WaitForExit()
                        End Using
                    Catch ex As Exception
                    End Try
                End If
            End If
        End Sub

    End Class

End Namespace
