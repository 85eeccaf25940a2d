Imports System.Windows.Forms
Imports Newtonsoft.Json.Linq
Imports MiniCAD.Forms
Imports MiniCAD.Localization

Namespace MiniCAD.Updates
    ''' <summary>
    ''' Controllo degli aggiornamenti: dopo 30 secondi e poi ogni 24 ore legge
    ''' version.json dal server; se è disponibile una versione più recente mostra
    ''' la finestra di aggiornamento appena MiniCAD è attivo e non minimizzato.
    ''' </summary>
    Module UpdateChecker

        ''' <summary>
        ''' Fallback used when AppSettings.UpdateBaseUrl is empty or whitespace.
        ''' </summary>
        Private Const DefaultUpdateBaseUrl As String = "https://updates.example/update/"

        ''' <summary>The update server: AppSettings.UpdateBaseUrl when set, else the built-in address.</summary>
        Friend ReadOnly Property UpdateBaseUrl As String
            Get
                Dim configured = Drawing.AppSettings.UpdateBaseUrl
                ' Normalises the configured address to exactly one trailing slash so
                ' "version.json" can be appended directly: "server/upd//" becomes "server/upd/"
                ' and "server/upd" becomes "server/upd/".
                Return If(String.IsNullOrWhiteSpace(configured), DefaultUpdateBaseUrl, configured.TrimEnd("/"c) & "/")
            End Get
        End Property
        ''' <summary>
        ''' 86,400,000 ms is 24 hours; the first poll fires after 30 seconds and the visibility
        ''' check runs every 2 seconds.
        ''' </summary>
        Private Const PollIntervalMs As Integer = 86400000
        Private Const InitialDelayMs As Integer = 30000
        Private Const VisibilityCheckIntervalMs As Integer = 2000

        ''' <summary>
        ''' Module state shared by all methods; these are Windows Forms timers, so every tick runs
        ''' on the UI thread and no locking is used.
        ''' </summary>
        Private _pollTimer As Timer
        Private _visibilityTimer As Timer
        Private _ownerForm As Form
        ''' <summary>
        ''' Set by FetchLatest and cleared once a prompt has been shown or handed to CheckNow, so
        ''' each update found is offered once per fetch.
        ''' </summary>
        Private _pendingUpdate As UpdateInfo
        ''' <summary>
        ''' Reentrancy guard: ShowDialog keeps pumping messages, so the visibility timer keeps
        ''' ticking while the prompt is open, and without this flag it would open a second prompt.
        ''' </summary>
        Private _isShowingPrompt As Boolean
        Private _started As Boolean
        Private _lastFetchError As String

        ''' <summary>
        ''' Only the first call has any effect, even with a different form, because _started is
        ''' never reset, not even by StopPolling.
        ''' </summary>
        Friend Sub Start(ownerForm As Form)
            If Not _started Then
                _started = True
                _ownerForm = ownerForm

                _pollTimer = New Timer With {.Interval = InitialDelayMs}
                AddHandler _pollTimer.Tick, AddressOf OnPollTick
                _pollTimer.Start()

                _visibilityTimer = New Timer With {.Interval = VisibilityCheckIntervalMs}
                AddHandler _visibilityTimer.Tick, AddressOf OnVisibilityTick
                _visibilityTimer.Start()
            End If
        End Sub

        Private Sub OnPollTick(sender As Object, e As EventArgs)
            ' The first tick comes after InitialDelayMs; changing the Interval here makes every
            ' later tick come 24 hours apart.
            _pollTimer.Interval = PollIntervalMs
            FetchLatest()
            TryShowPrompt()
        End Sub

        Private Sub OnVisibilityTick(sender As Object, e As EventArgs)
            TryShowPrompt()
        End Sub

        Private Sub FetchLatest()
            _lastFetchError = Nothing
            Try
                Using http As New Net.Http.HttpClient With {.Timeout = TimeSpan.FromSeconds(10)}
                    ' GetAwaiter().GetResult() waits synchronously, so the UI thread is blocked
                    ' for up to the 10-second timeout.
                    Dim json As JObject = JObject.Parse(http.GetStringAsync(UpdateBaseUrl & "version.json").GetAwaiter().GetResult())
                    Dim remoteVersion As New Version(json("version").ToString())
                    Dim localVersion As Version = My.Application.Info.Version
                    If remoteVersion > localVersion Then
                        _pendingUpdate = New UpdateInfo With {
                            .Version = json("version").ToString(),
                            .FileName = json("fileName").ToString(),
                            .ReleaseNotes = If(json("releaseNotes") IsNot Nothing, json("releaseNotes").ToString(), "")
                        }
                    Else
                        ' A remote version that is not newer drops any update still pending from
                        ' an earlier fetch.
                        _pendingUpdate = Nothing
                    End If
                End Using
            Catch ex As Exception
                ' Errori di rete o di formato: segnalati solo dal controllo manuale.
                _lastFetchError = ex.Message
            End Try
        End Sub

        ''' <summary>
        ''' All three conditions must hold: the owner form exists, it is not minimized, and some
        ''' form of this application is active; the active form need not be the owner.
        ''' </summary>
        Private Function CanShowNow() As Boolean
            If _ownerForm Is Nothing OrElse _ownerForm.IsDisposed Then
                Return False
            ElseIf _ownerForm.WindowState = FormWindowState.Minimized Then
                Return False
            Else
                Return Form.ActiveForm IsNot Nothing
            End If
        End Function

        Private Sub TryShowPrompt()
            If Not _isShowingPrompt AndAlso _pendingUpdate IsNot Nothing AndAlso CanShowNow() Then
                _isShowingPrompt = True
                Try
                    Dim info As UpdateInfo = _pendingUpdate
                    Using dlg As New UpdateNotifyForm(info)
                        dlg.ShowDialog(_ownerForm)
                    End Using
                    ' Cleared only after the dialog returns; if showing it throws, Finally still
                    ' resets the guard and the update stays pending for the next tick.
                    _pendingUpdate = Nothing
                Finally
                    _isShowingPrompt = False
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Manual check that reuses FetchLatest, so it also replaces the pending state the timers
        ''' use; fetch errors are shown only on this path.
        ''' </summary>
        Friend Sub CheckNow(ownerForm As Form)
            FetchLatest()
            If _lastFetchError IsNot Nothing Then
                MessageBox.Show(ownerForm, _lastFetchError,
                                Loc.T("UpdateChecker_Title_CheckUpdates"),
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            If _pendingUpdate Is Nothing Then
                MessageBox.Show(ownerForm, Loc.T("UpdateChecker_Msg_UpToDate"),
                                Loc.T("UpdateChecker_Title_CheckUpdates"),
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Dim info As UpdateInfo = _pendingUpdate
            ' Cleared before the dialog opens because this path does not set _isShowingPrompt;
            ' otherwise the visibility timer would show the same update a second time.
            _pendingUpdate = Nothing
            Using dlg As New UpdateNotifyForm(info)
                dlg.ShowDialog(ownerForm)
            End Using
        End Sub

        ''' <summary>
        ''' Stops and disposes both timers and detaches their handlers; since _started stays True, a
        ''' later Start call cannot restart polling.
        ''' </summary>
        Friend Sub StopPolling()
            If _pollTimer IsNot Nothing Then
                _pollTimer.Stop()
                RemoveHandler _pollTimer.Tick, AddressOf OnPollTick
                _pollTimer.Dispose()
                _pollTimer = Nothing
            End If
            If _visibilityTimer IsNot Nothing Then
                _visibilityTimer.Stop()
                RemoveHandler _visibilityTimer.Tick, AddressOf OnVisibilityTick
                _visibilityTimer.Dispose()
                _visibilityTimer = Nothing
            End If
        End Sub
    End Module
End Namespace
