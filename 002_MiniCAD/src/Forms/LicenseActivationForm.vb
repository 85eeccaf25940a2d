Imports System.Drawing
Imports System.Windows.Forms
Imports MiniCADLicensing
Imports MiniCAD.Localization

Namespace MiniCAD.Forms
''' <summary>
''' Modal dialog with three outcomes: OK after choosing the demo, OK after a verified activation, or
''' Cancel via Esci; since OK alone does not say which, callers must read StartedDemo and
''' ActivatedPayload.
''' </summary>
Public Class LicenseActivationForm
    Inherits Form

    Private _txtLicense As TextBox
    Private _lblError As Label
    Private _btnAttiva As Button
    Private _btnEsci As Button
    Private _btnDemo As Button

    ''' <summary>
    ''' These are set only by OnDemo or by a fully verified OnAttiva; after Cancel they remain
    ''' Nothing or False.
    ''' </summary>
    Private _activatedLicenseString As String
    Private _activatedPayload As LicensePayload
    Private _startedDemo As Boolean

    ''' <summary>Stringa di licenza attivata (valorizzata solo dopo un'attivazione riuscita).</summary>
    Public ReadOnly Property ActivatedLicenseString As String
        Get
            Return _activatedLicenseString
        End Get
    End Property

    ''' <summary>Payload decodificato della licenza attivata.</summary>
    Public ReadOnly Property ActivatedPayload As LicensePayload
        Get
            Return _activatedPayload
        End Get
    End Property

    ''' <summary>True quando l'utente ha scelto "Avvia demo".</summary>
    Public ReadOnly Property StartedDemo As Boolean
        Get
            Return _startedDemo
        End Get
    End Property

    ''' <summary>
    ''' demoAllowed only enables or disables the demo button and picks its tooltip text; the form
    ''' keeps no record of past demo use.
    ''' </summary>
    Public Sub New(Optional demoAllowed As Boolean = True)
        Text = Loc.T("LicenseActivationForm_Title")
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(460, 220)
        MaximizeBox = False
        MinimizeBox = False

        Dim lbl = New Label() With {.Text = Loc.T("LicenseActivationForm_Lbl_Info"), .Location = New Point(12, 12), .AutoSize = True}
        ' Multiline with a monospace font so a long pasted key wraps and stays readable.
        _txtLicense = New TextBox() With {.Location = New Point(12, 36), .Size = New Size(436, 90), .Multiline = True, .ScrollBars = ScrollBars.Vertical, .Font = New Font(FontFamily.GenericMonospace, 8.25!)}
        ' Starts empty and is cleared at each activation attempt, so it shows only the latest
        ' error.
        _lblError = New Label() With {.Location = New Point(12, 132), .Size = New Size(436, 50), .ForeColor = Color.Firebrick, .Text = ""}

        _btnDemo = New Button() With {.Text = Loc.T("LicenseActivationForm_Btn_Demo"), .Location = New Point(12, 186), .Width = 100, .Enabled = demoAllowed}
        Dim tip As New ToolTip With {.InitialDelay = 300}
        tip.SetToolTip(_btnDemo, If(demoAllowed, Loc.T("LicenseActivationForm_Tooltip_Demo"), Loc.T("LicenseActivationForm_Tooltip_DemoUsed")))

        _btnAttiva = New Button() With {.Text = Loc.T("LicenseActivationForm_Btn_Attiva"), .Location = New Point(292, 186), .Width = 75}
        ' Attiva has no DialogResult, so the form stays open after an error and closes only when
        ' OnAttiva sets the result; Esci closes through its Cancel result.
        _btnEsci = New Button() With {.Text = Loc.T("LicenseActivationForm_Btn_Esci"), .Location = New Point(373, 186), .Width = 75, .DialogResult = DialogResult.Cancel}

        AddHandler _btnDemo.Click, AddressOf OnDemo
        AddHandler _btnAttiva.Click, AddressOf OnAttiva
        AcceptButton = _btnAttiva
        CancelButton = _btnEsci

        Controls.AddRange(New Control() {lbl, _txtLicense, _lblError, _btnDemo, _btnAttiva, _btnEsci})
    End Sub

    ''' <summary>
    ''' The demo path skips every license check and sets no license data.
    ''' </summary>
    Private Sub OnDemo(sender As Object, e As EventArgs)
        _startedDemo = True
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub OnAttiva(sender As Object, e As EventArgs)
        _lblError.Text = ""
        ' Trimming removes whitespace around a pasted key, so whitespace-only input is treated as
        ' empty.
        Dim raw = _txtLicense.Text.Trim()
        If raw.Length = 0 Then
            _lblError.Text = Loc.T("LicenseActivationForm_Err_Empty")
            Return
        End If

        ' 1) Decifra il payload (offline).
        Dim payload As LicensePayload
        ' Any exception from decryption is reported as an invalid key, whatever its cause.
        Try
            payload = LicenseCrypto.Decrypt(raw)
        Catch
            _lblError.Text = Loc.T("LicenseActivationForm_Err_Invalid")
            Return
        End Try

        ' 2) Cross-check online sul database/API: la chiave può essere stata revocata
        '    dopo il rilascio, quindi il solo payload non basta.
        Dim rec As LicenseRecord
        ' The lookup blocks the UI thread, so a wait cursor is shown; Finally restores it on
        ' success and also when the Catch returns.
        Me.Cursor = Cursors.WaitCursor
        Try
            ' UsesApi picks either the HTTP API or a direct database query; both look up the
            ' customer code in the table named by the decrypted payload.
            If payload.UsesApi Then
                rec = LicenseApiClient.FetchLicense(payload.ApiBaseUrl, payload.ApiKey, payload.TableName, payload.CodiceCliente)
            Else
                rec = LicenseDbClient.FetchLicense(payload.ConnectionString, payload.TableName, payload.CodiceCliente)
            End If
        Catch
            ' Any lookup failure, not only network errors, is shown as an unreachable server.
            _lblError.Text = Loc.T("LicenseActivationForm_Err_ServerUnreachable")
            Return
        Finally
            Me.Cursor = Cursors.Default
        End Try

        ' Nothing means the server has no record for this customer code.
        If rec Is Nothing Then
            _lblError.Text = Loc.T("LicenseActivationForm_Err_CustomerNotFound")
            Return
        End If

        ' Only the date parts are compared, so a license ending today is still accepted while one
        ' that ended yesterday is rejected with its end date shown as dd/MM/yyyy.
        If rec.DataFineLicenza.Date < DateTime.Today Then
            _lblError.Text = Loc.T("LicenseActivationForm_Err_Expired", rec.DataFineLicenza.ToString("dd/MM/yyyy"))
            Return
        End If

        ' La tabella del server è la fonte autorevole: copiamo i dati verificati nel payload.
        payload.RagioneSociale = rec.RagioneSociale
        payload.DataFineLicenza = rec.DataFineLicenza
        payload.NumeroLicenze = rec.NumeroLicenze

        ' Saving happens before the result fields are set, so an exception here leaves
        ' ActivatedLicenseString and ActivatedPayload unset and the form open.
        Licensing.LicenseStorage.SaveLicense(raw, DateTime.Now, rec.RagioneSociale, rec.DataFineLicenza, rec.NumeroLicenze, True, True, True, False)
        ' The trimmed raw text is kept as the license string, while the returned payload carries
        ' the server-verified fields.
        _activatedLicenseString = raw
        _activatedPayload = payload
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
End Namespace
