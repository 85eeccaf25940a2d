Imports System.Threading
Imports System.Windows.Forms
Imports MiniCADLicensing

Namespace MiniCAD.Licensing
    ''' <summary>
    ''' Holds this program's seat in the licence's session table ("[TableName]_Sessioni", see
    ''' LicenseSessionClient) and keeps it alive with a heartbeat shorter than the table's stale
    ''' limit. Licences served through the API hold no seat here.
    ''' </summary>
    Public Module LicenseSessionManager

        Private Const HeartbeatMinutes As Integer = 2

        Private _payload As LicensePayload
        Private _sessionId As Guid?
        Private _heartbeat As System.Threading.Timer

        Private Function SessionTableName(payload As LicensePayload) As String
            Return payload.TableName & "_Sessioni"
        End Function

        ''' <summary>
        ''' True when a seat is taken (or none is needed). When all seats are in use, or the table
        ''' cannot be reached, the user is told and False is returned.
        ''' </summary>
        Public Function TryAcquireSeat(payload As LicensePayload) As Boolean
            If payload Is Nothing Then Return False
            If payload.UsesApi Then Return True
            Dim active As Integer
            Dim sid As Guid?
            Try
                LicenseSessionClient.EnsureTable(payload.ConnectionString, SessionTableName(payload))
                sid = LicenseSessionClient.TryAcquireSession(payload.ConnectionString, SessionTableName(payload), payload.CodiceCliente,
                                                             payload.NumeroLicenze, Environment.MachineName, Environment.UserName, active)
            Catch ex As Exception
                MessageBox.Show(Localization.Loc.T("LicenseSession_Msg_ServerError", ex.Message), Localization.Loc.T("LicenseSession_Title"),
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End Try
            If Not sid.HasValue Then
                MessageBox.Show(Localization.Loc.T("LicenseSession_Msg_NoSeat", active, payload.NumeroLicenze), Localization.Loc.T("LicenseSession_Title"),
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If
            _payload = payload
            _sessionId = sid
            Dim period = TimeSpan.FromMinutes(HeartbeatMinutes)
            _heartbeat = New System.Threading.Timer(AddressOf Beat, Nothing, period, period)
            Return True
        End Function

        Private Sub Beat(state As Object)
            Dim p = _payload
            Dim sid = _sessionId
            If p Is Nothing OrElse Not sid.HasValue Then Return
            Try
                LicenseSessionClient.Heartbeat(p.ConnectionString, SessionTableName(p), sid.Value, p.CodiceCliente)
            Catch
                ' A missed beat is retried on the next tick.
            End Try
        End Sub

        ''' <summary>Gives the seat back; does nothing when no seat is held.</summary>
        Public Sub ReleaseSeat()
            If _heartbeat IsNot Nothing Then
                _heartbeat.Dispose()
                _heartbeat = Nothing
            End If
            Dim p = _payload
            Dim sid = _sessionId
            _payload = Nothing
            _sessionId = Nothing
            If p Is Nothing OrElse Not sid.HasValue Then Return
            Try
                LicenseSessionClient.ReleaseSession(p.ConnectionString, SessionTableName(p), sid.Value, p.CodiceCliente)
            Catch
                ' An unreachable server purges the stale seat by itself.
            End Try
        End Sub

    End Module
End Namespace
