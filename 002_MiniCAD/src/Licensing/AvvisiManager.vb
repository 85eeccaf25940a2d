Imports MiniCADLicensing

Namespace MiniCAD.Licensing
    ''' <summary>
    ''' Manages periodic polling for pending avvisi and display of AvvisoForm modal popups.
    ''' Avvisi are only shown when MiniCAD has focus (is the active window in the foreground)
    ''' and only one is shown at a time.  Any avviso that arrives during display is queued
    ''' and shown next as soon as the modal is dismissed.
    ''' </summary>
    Friend Module AvvisiManager

        Private Const PollIntervalMs As Integer = 120000 ' 2 minutes
        Private Const InitialDelayMs As Integer = 15000  ' first poll 15 s after startup
        Private Const VisibilityCheckIntervalMs As Integer = 2000 ' check focus every 2 s

        ''' <summary>
        ''' Tick means these are Windows Forms timers, so every handler runs on the UI thread and
        ''' the queue needs no locking.
        ''' </summary>
        Private _pollTimer As Timer
        Private _visibilityTimer As Timer
        Private _payload As LicensePayload
        Private _ownerForm As Form
        Private _pendingQueue As New List(Of AvvisoRecord)()
        Private _isShowingAvvisi As Boolean = False
        Private _started As Boolean = False

        Friend Sub Start(payload As LicensePayload, ownerForm As Form)
            ' A Nothing payload leaves _started False, so a later call can still start.
            If _started OrElse payload Is Nothing Then Return
            _started = True
            _payload = payload
            _ownerForm = ownerForm

            ' Periodic poller for new avvisi from API/DB
            _pollTimer = New Timer() With {.Interval = InitialDelayMs}
            AddHandler _pollTimer.Tick, AddressOf OnPollTick
            _pollTimer.Start()

            ' Fast timer: checks every 2 s whether MiniCAD regained focus
            _visibilityTimer = New Timer() With {.Interval = VisibilityCheckIntervalMs}
            AddHandler _visibilityTimer.Tick, AddressOf OnVisibilityTick
            _visibilityTimer.Start()
        End Sub

        Private Sub OnPollTick(sender As Object, e As EventArgs)
            ' After first (startup) tick, switch to regular 2-minute interval
            _pollTimer.Interval = PollIntervalMs
            FetchAndQueue()
            ' Also try to show in case window is already active
            TryShowQueued()
        End Sub

        Private Sub OnVisibilityTick(sender As Object, e As EventArgs)
            TryShowQueued()
        End Sub

        Private Sub FetchAndQueue()
            If _payload Is Nothing Then Return

            Dim avvisi As List(Of AvvisoRecord)
            Try
                If _payload.UsesApi Then
                    avvisi = LicenseApiClient.FetchPendingForClient(_payload.ApiBaseUrl, _payload.ApiKey, _payload.TableName, _payload.CodiceCliente, Environment.MachineName, Environment.UserName)
                Else
                    avvisi = AvvisoClient.FetchPendingForClient(_payload.ConnectionString, _payload.TableName, _payload.CodiceCliente, Environment.MachineName, Environment.UserName)
                End If
            Catch
                ' On a failed fetch the queue is left as it is; the next poll retries.
                Return
            End Try

            For Each avviso In avvisi
                ' The same unread notice comes back on every poll until it is marked read, so
                ' AvvisoId keeps it queued only once.
                If Not _pendingQueue.Exists(Function(a) a.AvvisoId = avviso.AvvisoId) Then
                    _pendingQueue.Add(avviso)
                End If
            Next
        End Sub

        ' MiniCAD is allowed to show avvisi only when its window is not
        ' minimised AND another application does not own foreground focus.
        ' This means: if the user alt-tabbed away or clicked another app,
        ' the avviso stays queued until MiniCAD regains focus.
        Private Function CanShowNow() As Boolean
            If _ownerForm Is Nothing OrElse _ownerForm.IsDisposed Then Return False
            If _ownerForm.WindowState = FormWindowState.Minimized Then Return False
            ' Allow only if MiniCAD currently holds foreground focus
            Return Form.ActiveForm IsNot Nothing
        End Function

        Private Sub TryShowQueued()
            If _isShowingAvvisi OrElse _pendingQueue.Count = 0 Then Return
            If Not CanShowNow() Then Return

            ' Set before the first dialog because timer ticks still run during ShowDialog; without
            ' the flag they would re-enter here and stack extra popups.
            _isShowingAvvisi = True
            Try
                ' Iterate over a copy: ShowDialog keeps pumping messages, so poll ticks can add to
                ' _pendingQueue while a dialog is open, and RemoveAll below also changes it. Items
                ' added meanwhile wait for a later tick.
                Dim toShow = New List(Of AvvisoRecord)(_pendingQueue)

                For Each avviso In toShow
                    ' Forms shown with ShowDialog are not disposed on close, so Using releases
                    ' each one.
                    Using avvisoDialog As New MiniCAD.Forms.AvvisoForm(avviso.Messaggio)
                        avvisoDialog.ShowDialog(_ownerForm)
                    End Using

                    Try
                        If _payload.UsesApi Then
                            LicenseApiClient.MarkAsRead(_payload.ApiBaseUrl, _payload.ApiKey, _payload.TableName, avviso.AvvisoId, _payload.CodiceCliente, Environment.MachineName, Environment.UserName)
                        Else
                            AvvisoClient.MarkAsRead(_payload.ConnectionString, _payload.TableName, avviso.AvvisoId, _payload.CodiceCliente, Environment.MachineName, Environment.UserName)
                        End If
                    Catch
                    End Try

                    ' Removed whether or not MarkAsRead succeeded, so a notice that stays unread
                    ' can be fetched and shown again later.
                    _pendingQueue.RemoveAll(Function(a) a.AvvisoId = avviso.AvvisoId)
                Next
            Finally
                _isShowingAvvisi = False
            End Try
        End Sub

        ''' <summary>
        ''' _started stays True, so Start cannot restart polling afterwards.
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
