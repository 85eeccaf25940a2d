Imports System.Windows.Forms
Imports MiniCADLicensing

Namespace MiniCAD.Licensing
    ''' <summary>
    ''' The licence check run at start: a stored licence that decrypts, is confirmed by the
    ''' licence server and gets a seat is used; otherwise the activation form is shown, with the
    ''' demo allowed while the trial has days left. Exit on the form ends the program.
    ''' </summary>
    Public Module LicenseGate

        ''' <summary>The verified licence in use; Nothing in demo mode.</summary>
        Public Property CurrentLicense As LicensePayload

        ''' <summary>True while the program runs as a demo (saving disabled).</summary>
        Public Property IsDemoMode As Boolean

        Public Function EnsureLicenseValid() As Boolean
            Dim stored = TryLoadStoredLicense()
            If stored IsNot Nothing AndAlso LicenseSessionManager.TryAcquireSeat(stored) Then
                CurrentLicense = stored
                IsDemoMode = False
                Return True
            End If

            Using activationForm As New MiniCAD.Forms.LicenseActivationForm(DemoManager.IsDemoAvailable())
                If activationForm.ShowDialog() <> DialogResult.OK Then Return False
                If activationForm.StartedDemo Then
                    DemoManager.StartDemo()
                    CurrentLicense = Nothing
                    IsDemoMode = True
                    Return True
                End If
                If Not LicenseSessionManager.TryAcquireSeat(activationForm.ActivatedPayload) Then Return False
                CurrentLicense = activationForm.ActivatedPayload
                IsDemoMode = False
                Return True
            End Using
        End Function

        ''' <summary>
        ''' The stored licence string, decrypted and checked again against the licence server
        ''' (it may have been revoked or have expired since it was saved). Nothing when any step fails.
        ''' </summary>
        Private Function TryLoadStoredLicense() As LicensePayload
            Dim raw = LicenseStorage.LoadLicenseString()
            If String.IsNullOrEmpty(raw) Then Return Nothing
            Try
                Dim payload = LicenseCrypto.Decrypt(raw)
                Dim rec = If(payload.UsesApi,
                             LicenseApiClient.FetchLicense(payload.ApiBaseUrl, payload.ApiKey, payload.TableName, payload.CodiceCliente),
                             LicenseDbClient.FetchLicense(payload.ConnectionString, payload.TableName, payload.CodiceCliente))
                If rec Is Nothing OrElse rec.DataFineLicenza.Date < DateTime.Today Then Return Nothing
                payload.RagioneSociale = rec.RagioneSociale
                payload.DataFineLicenza = rec.DataFineLicenza
                payload.NumeroLicenze = rec.NumeroLicenze
                payload.ModuloOfferteMenu = rec.ModuloOfferteMenu
                payload.ModuloGraficoASOfferte = rec.ModuloGraficoASOfferte
                payload.ModuloStampaOfferta = rec.ModuloStampaOfferta
                payload.ModuloASofferteStandalone = rec.ModuloASofferteStandalone
                Return payload
            Catch
                Return Nothing
            End Try
        End Function

    End Module

    ''' <summary>
    ''' The start-up hotkey that skips the licence check. It grants no bypass: the check stays
    ''' in force for every start.
    ''' </summary>
    Public Module LicenseBypass
        Public Function IsHotkeyBypassActive() As Boolean
            Return False
        End Function
    End Module
End Namespace
