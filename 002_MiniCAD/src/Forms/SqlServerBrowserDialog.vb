' Lets the user find a SQL Server instance on the network and turn it, together with
' authentication and database settings, into a connection string. Servers are found in one of two
' ways: through the SqlDataSourceEnumerator broadcast, or by scanning a run of consecutive IPv4
' addresses. In the scan, each host is asked for its instance list over UDP port 1434 and, if that
' yields nothing, probed with a TCP connect on the chosen port. Both searches feed
' AddServerToList, which fills the list without duplicates, and picking a row copies its text into
' the server box. OK and Test share BuildConnectionString, but only OK stores the result in
' ConnectionString and closes the dialog; while a search runs both search buttons stay disabled.
Imports System.Data.Sql
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text

Namespace MiniCAD.Forms
    ''' <summary>
    ''' Mini SQL Server browser dialog.
    ''' Two search modes:
    '''   1. Broadcast – SqlDataSourceEnumerator (same as SSMS)
    '''   2. IP-Range scan – async SSRP on port 1434 + fallback TCP connect on the chosen port
    ''' </summary>
    Friend Partial Class SqlServerBrowserDialog

        ' ─── Dark theme colors ──────────────────────────────────────────────────
        Private Shared ReadOnly BgDark As Color = Color.FromArgb(40, 40, 55)
        Private Shared ReadOnly BgCtrl As Color = Color.FromArgb(55, 55, 72)
        Private Shared ReadOnly FgMain As Color = Color.White
        Private Shared ReadOnly FgSub As Color = Color.LightGray
        Private Shared ReadOnly AccentBlue As Color = Color.FromArgb(50, 62, 90)
        Private Shared ReadOnly BorderCol As Color = Color.FromArgb(80, 80, 105)

        ' ─── Results ────────────────────────────────────────────────────────────
        ''' <summary>The connection string built from the selected server and auth settings.</summary>
        Public Property ConnectionString As String

        ''' <summary>
        ''' The child controls are created before BuildUI runs because BuildUI only positions and
        ''' configures them. ClientSize is also set first because AddSeparator sizes each separator
        ''' from ClientSize.Width (520 - 16 = 504 pixels).
        ''' </summary>
        Public Sub New()
            Text = MiniCAD.Localization.Loc.T("SqlServerBrowserDialog_Title")
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterParent
            MaximizeBox = False
            MinimizeBox = False
            ClientSize = New Size(520, 617)
            BackColor = BgDark
            ForeColor = FgMain

            _lvServers = New ListView()
            _txtStartIp = New TextBox()
            _numCount = New NumericUpDown()
            _numPort = New NumericUpDown()
            _btnBroadcast = New Button()
            _btnScanRange = New Button()
            _lblScanStatus = New Label()
            _txtServerInstance = New TextBox()
            _rbWindows = New RadioButton()
            _rbSql = New RadioButton()
            _txtUser = New TextBox()
            _txtPassword = New TextBox()
            _txtDatabase = New TextBox()
            _btnTest = New Button()
            _lblTestResult = New Label()

            BuildUI()
        End Sub

        Private Sub BuildUI()
            ' y is a running vertical cursor: each row is placed at the current y, and the
            ' following "y +=" advances it by that row's height plus spacing. Inserting a row
            ' therefore means adjusting the increments after it.
            Dim y As Integer = 12

            ' ── "Search Server" section ─────────────────────────────────────────
            AddSectionLabel(MiniCAD.Localization.Loc.T("SqlServerBrowserDialog_Section_Search"), 12, y) : y += 24

            AddLabel(MiniCAD.Localization.Loc.T("SqlServerBrowserDialog_Lbl_StartIp"), 12, y) : y += 18
            _txtStartIp.Location = New Point(12, y) : _txtStartIp.Width = 140
            _txtStartIp.BackColor = BgCtrl : _txtStartIp.ForeColor = FgMain
            _txtStartIp.BorderStyle = BorderStyle.FixedSingle : Controls.Add(_txtStartIp)

            AddLabel(MiniCAD.Localization.Loc.T("SqlServerBrowserDialog_Lbl_AddressCount"), 168, y + 3)
            _numCount.Location = New Point(240, y) : _numCount.Width = 60
            ' The count bounds the scan size. Because the scan starts one probe per address all at
            ' once, it also caps the number of concurrent probes at 254.
            _numCount.Minimum = 1 : _numCount.Maximum = 254 : _numCount.Value = 20
            _numCount.BackColor = BgCtrl : _numCount.ForeColor = FgMain
            Controls.Add(_numCount)

            AddLabel(MiniCAD.Localization.Loc.T("SqlServerBrowserDialog_Lbl_TcpPort"), 310, y + 3)
            _numPort.Location = New Point(380, y) : _numPort.Width = 70
            ' The port defaults to 1433. ScanHostAsync leaves the port out of a discovered server
            ' name only when it equals 1433, so any other value shows up as "ip,port".
            _numPort.Minimum = 1 : _numPort.Maximum = 65535 : _numPort.Value = 1433
            _numPort.BackColor = BgCtrl : _numPort.ForeColor = FgMain
            Controls.Add(_numPort)

            y += 28

            _btnBroadcast.Text = MiniCAD.Localization.Loc.T("SqlServerBrowserDialog_Btn_Broadcast")
            _btnBroadcast.Location = New Point(12, y) : _btnBroadcast.Width = 200 : _btnBroadcast.Height = 26
            _btnBroadcast.BackColor = AccentBlue : _btnBroadcast.ForeColor = FgMain
            _btnBroadcast.FlatStyle = FlatStyle.Flat
            ' Both search handlers disable both search buttons while they run, so only one search
            ' at a time writes to the list and the status label.
            AddHandler _btnBroadcast.Click, AddressOf OnBroadcastSearch : Controls.Add(_btnBroadcast)

            _btnScanRange.Text = MiniCAD.Localization.Loc.T("SqlServerBrowserDialog_Btn_ScanRange")
            _btnScanRange.Location = New Point(220, y) : _btnScanRange.Width = 200 : _btnScanRange.Height = 26
            _btnScanRange.BackColor = AccentBlue : _btnScanRange.ForeColor = FgMain
            _btnScanRange.FlatStyle = FlatStyle.Flat
            AddHandler _btnScanRange.Click, AddressOf OnScanRange : Controls.Add(_btnScanRange)

            y += 32

            Dim lblHint As New Label() With {
                .Text = MiniCAD.Localization.Loc.T("SqlServerBrowserDialog_Hint_TcpFallback"),
                .Location = New Point(12, y), .Size = New Size(496, 32),
                .ForeColor = FgSub, .Font = New Font("Segoe UI", 7.5F)
            }
            Controls.Add(lblHint)

            y += 36

            ' Starts empty; the search handlers write their progress, result counts or error
            ' messages here.
            _lblScanStatus.Text = "" : _lblScanStatus.Location = New Point(12, y)
            _lblScanStatus.Size = New Size(496, 18) : _lblScanStatus.ForeColor = FgSub
            Controls.Add(_lblScanStatus)

            y += 24

            _lvServers.Location = New Point(12, y) : _lvServers.Size = New Size(496, 140)
            _lvServers.View = View.Details : _lvServers.FullRowSelect = True
            _lvServers.GridLines = True : _lvServers.MultiSelect = False
            _lvServers.HideSelection = False
            _lvServers.BackColor = BgCtrl : _lvServers.ForeColor = FgMain
            _lvServers.Columns.Add(MiniCAD.Localization.Loc.T("SqlServerBrowserDialog_Col_ServerInstance"), 320)
            _lvServers.Columns.Add(MiniCAD.Localization.Loc.T("SqlServerBrowserDialog_Col_Version"), 160)
            ' Selecting a row only copies its display text into the server box. The box stays
            ' editable, and BuildConnectionString reads the box, not the list.
            AddHandler _lvServers.SelectedIndexChanged, AddressOf OnServerSelected
            Controls.Add(_lvServers)

            y += 148

            ' ── "Server Instance" ───────────────────────────────────────────────
            AddLabel(MiniCAD.Localization.Loc.T("SqlServerBrowserDialog_Lbl_ServerInstance"), 12, y) : y += 18
            _txtServerInstance.Location = New Point(12, y) : _txtServerInstance.Width = 496
            _txtServerInstance.BackColor = BgCtrl : _txtServerInstance.ForeColor = FgMain
            _txtServerInstance.BorderStyle = BorderStyle.FixedSingle
            Controls.Add(_txtServerInstance)

            y += 32
            AddSeparator(y) : y += 12

            ' ── "Authentication" section ────────────────────────────────────────
            AddSectionLabel(MiniCAD.Localization.Loc.T("SqlServerBrowserDialog_Section_Auth"), 12, y) : y += 24

            _rbWindows.Text = MiniCAD.Localization.Loc.T("SqlServerBrowserDialog_Rb_WindowsAuth")
            _rbWindows.Location = New Point(12, y) : _rbWindows.AutoSize = True
            ' Windows authentication starts checked, matching the user and password boxes, which
            ' start disabled below; OnAuthTypeChanged keeps them in step afterwards.
            _rbWindows.ForeColor = FgMain : _rbWindows.Checked = True
            AddHandler _rbWindows.CheckedChanged, AddressOf OnAuthTypeChanged
            Controls.Add(_rbWindows)

            y += 22
            _rbSql.Text = MiniCAD.Localization.Loc.T("SqlServerBrowserDialog_Rb_SqlAuth")
            _rbSql.Location = New Point(12, y) : _rbSql.AutoSize = True : _rbSql.ForeColor = FgMain
            ' Both radio buttons share the handler, so a switch fires it twice, once for the
            ' button that unchecks and once for the one that checks. It reads only _rbSql.Checked,
            ' so both calls produce the same state.
            AddHandler _rbSql.CheckedChanged, AddressOf OnAuthTypeChanged
            Controls.Add(_rbSql)

            y += 24
            AddLabel(MiniCAD.Localization.Loc.T("SqlServerBrowserDialog_Lbl_User"), 30, y + 3)
            _txtUser.Location = New Point(110, y) : _txtUser.Width = 180
            _txtUser.Enabled = False : _txtUser.BackColor = BgCtrl : _txtUser.ForeColor = FgMain
            _txtUser.BorderStyle = BorderStyle.FixedSingle : Controls.Add(_txtUser)

            AddLabel(MiniCAD.Localization.Loc.T("SqlServerBrowserDialog_Lbl_Password"), 300, y + 3)
            _txtPassword.Location = New Point(364, y) : _txtPassword.Width = 144
            ' UseSystemPasswordChar only masks the display; the typed text itself is passed
            ' unchanged into the connection string.
            _txtPassword.Enabled = False : _txtPassword.UseSystemPasswordChar = True
            _txtPassword.BackColor = BgCtrl : _txtPassword.ForeColor = FgMain
            _txtPassword.BorderStyle = BorderStyle.FixedSingle : Controls.Add(_txtPassword)

            y += 30
            AddLabel(MiniCAD.Localization.Loc.T("SqlServerBrowserDialog_Lbl_Database"), 12, y) : y += 18
            _txtDatabase.Location = New Point(12, y) : _txtDatabase.Width = 300
            _txtDatabase.BackColor = BgCtrl : _txtDatabase.ForeColor = FgMain
            _txtDatabase.BorderStyle = BorderStyle.FixedSingle : Controls.Add(_txtDatabase)

            _btnTest.Text = MiniCAD.Localization.Loc.T("SqlServerBrowserDialog_Btn_TestConnection")
            _btnTest.Location = New Point(326, y - 1) : _btnTest.Width = 182 : _btnTest.Height = 26
            _btnTest.BackColor = Color.FromArgb(55, 55, 70) : _btnTest.ForeColor = FgSub
            _btnTest.FlatStyle = FlatStyle.Flat : AddHandler _btnTest.Click, AddressOf OnTestConnection
            Controls.Add(_btnTest)

            y += 32
            _lblTestResult.Text = "" : _lblTestResult.Location = New Point(12, y)
            _lblTestResult.Size = New Size(496, 18) : _lblTestResult.ForeColor = FgSub
            Controls.Add(_lblTestResult)

            y += 24
            AddSeparator(y) : y += 12

            Dim btnOk As New Button() With {
                .Text = MiniCAD.Localization.Loc.T("Common_OK"), .Location = New Point(326, y), .Width = 90, .Height = 28,
                .BackColor = Color.FromArgb(45, 120, 70), .ForeColor = FgMain, .FlatStyle = FlatStyle.Flat
            }
            ' The OK button has no DialogResult of its own, so the dialog closes only when OnOk
            ' accepts the input; a validation failure leaves it open.
            AddHandler btnOk.Click, AddressOf OnOk
            Controls.Add(btnOk)

            Dim btnCancel As New Button() With {
                .Text = MiniCAD.Localization.Loc.T("Common_Cancel"), .Location = New Point(422, y), .Width = 86, .Height = 28,
                .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = FgSub,
                .FlatStyle = FlatStyle.Flat, .DialogResult = DialogResult.Cancel
            }
            ' Setting CancelButton makes Esc close the dialog with DialogResult.Cancel, leaving
            ' ConnectionString unset.
            CancelButton = btnCancel : Controls.Add(btnCancel)
        End Sub

        ' ─── IP-range helper ────────────────────────────────────────────────────
        Private Shared Function BuildIpRange(startIp As IPAddress, count As Integer) As List(Of String)
            Dim bytes As Byte() = startIp.GetAddressBytes()
            Dim base32 As UInt32 = CUInt(bytes(0)) << 24 Or CUInt(bytes(1)) << 16 Or CUInt(bytes(2)) << 8 Or CUInt(bytes(3))
            Dim ips As New List(Of String)(count)
            For i As Integer = 0 To count - 1
                Dim val As UInt32 = base32 + CUInt(i)
                Dim arr As Byte() = New Byte(3) {}
                ' Each shift moves the wanted octet into the low byte, and the mask drops the
                ' higher bytes so the value fits in CByte without overflowing.
                arr(0) = CByte((val >> 24) And &HFFUI)
                arr(1) = CByte((val >> 16) And &HFFUI)
                arr(2) = CByte((val >> 8) And &HFFUI)
                arr(3) = CByte(val And &HFFUI)
                ips.Add(String.Join(".", arr.Select(Function(x) x.ToString())))
            Next
            Return ips
        End Function

        ' ─── SSRP text response parser ──────────────────────────────────────────
        Private Shared Sub ParseSsrpResponse(ip As String, text As String, result As List(Of SqlInstanceInfo))
            ' The decoded text is a sequence of instance records separated by ";;", each a flat
            ' list of alternating key and value fields separated by ";". For
            ' "ServerName;HOST;InstanceName;SQLEXPRESS;Version;15.0;;" there is one block of six
            ' parts, read as three pairs at i = 0, 2 and 4.
            Dim blocks As String() = text.Split(New String() {";;"}, StringSplitOptions.RemoveEmptyEntries)
            For Each block As String In blocks
                Dim parts As String() = block.Split(";"c)
                ' The server name falls back to the queried IP when the record has no ServerName
                ' pair.
                Dim serverName As String = ip
                Dim instanceName As String = ""
                Dim version As String = ""
                ' Stepping by two up to Length - 2 visits only complete pairs, so a trailing key
                ' without a value is ignored. Keys other than the three below are skipped.
                For i As Integer = 0 To parts.Length - 2 Step 2
                    Select Case parts(i)
                        Case "ServerName" : serverName = parts(i + 1)
                        Case "InstanceName" : instanceName = parts(i + 1)
                        Case "Version" : version = parts(i + 1)
                    End Select
                Next
                ' Records without an instance name are dropped, which also discards stray
                ' fragments left by the split.
                If String.IsNullOrWhiteSpace(instanceName) = False Then
                    result.Add(New SqlInstanceInfo() With {
                        .ServerName = serverName,
                        .InstanceName = instanceName,
                        .Version = version
                    })
                End If
            Next
        End Sub

        ' ─── Add/deduplicate entry to ListView ──────────────────────────────────
        Private Sub AddServerToList(serverName As String, instanceName As String, version As String)
            ' The default instance name MSSQLSERVER, or no name at all, is shown as the bare
            ' server name. Any other instance becomes "server\instance"; for example, HOST and
            ' SQLEXPRESS give "HOST\SQLEXPRESS".
            Dim display As String = If(String.IsNullOrWhiteSpace(instanceName) OrElse instanceName.Equals("MSSQLSERVER", StringComparison.OrdinalIgnoreCase), serverName, serverName & "\" & instanceName)
            ' Duplicates are found by a case-insensitive linear scan of the display text. The same
            ' instance reported by both searches, or by repeated scans, therefore appears once, as
            ' long as the texts match.
            For Each existing As ListViewItem In _lvServers.Items
                If existing.Text.Equals(display, StringComparison.OrdinalIgnoreCase) Then Return
            Next
            Dim item As ListViewItem = New ListViewItem(display)
            ' A missing version is shown as "-" so the column is never blank.
            item.SubItems.Add(If(String.IsNullOrWhiteSpace(version), "-", version))
            _lvServers.Items.Add(item)
        End Sub

        ' ─── Event Handlers ─────────────────────────────────────────────────────
        Private Sub OnServerSelected(sender As Object, e As EventArgs)
            ' SelectedIndexChanged also fires when the selection is cleared, so an empty selection
            ' leaves the server box as it is.
            If _lvServers.SelectedItems.Count = 0 Then Return
            _txtServerInstance.Text = _lvServers.SelectedItems(0).Text
        End Sub

        Private Sub OnAuthTypeChanged(sender As Object, e As EventArgs)
            _txtUser.Enabled = _rbSql.Checked : _txtPassword.Enabled = _rbSql.Checked
        End Sub

        ''' <summary>
        ''' ConnectionString is assigned before DialogResult and Close, so the caller can read it as
        ''' soon as ShowDialog returns OK. When BuildConnectionString returns Nothing, it has
        ''' already shown its message and the dialog stays open.
        ''' </summary>
        Private Sub OnOk(sender As Object, e As EventArgs)
            Dim cs As String = BuildConnectionString()
            If cs IsNot Nothing Then
                ConnectionString = cs : DialogResult = DialogResult.OK : Close()
            End If
        End Sub

        ''' <summary>
        ''' Returns Nothing after a warning when the server box is empty, or when SQL authentication
        ''' is chosen without a user name. Otherwise it builds the string with
        ''' SqlConnectionStringBuilder, which quotes the values as needed. OK and Test both call
        ''' this method, so both apply the same checks.
        ''' </summary>
        Private Function BuildConnectionString() As String
            Dim instance As String = _txtServerInstance.Text.Trim()
            If String.IsNullOrEmpty(instance) Then
                MessageBox.Show(MiniCAD.Localization.Loc.T("SqlServerBrowserDialog_Msg_NoServerSelected"), MiniCAD.Localization.Loc.T("SqlServerBrowserDialog_Title"),
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return Nothing
            End If

            Dim sb As New Data.SqlClient.SqlConnectionStringBuilder()
            sb.DataSource = instance
            ' The database is optional; without it no Initial Catalog is written, and the login's
            ' default database applies.
            If String.IsNullOrWhiteSpace(_txtDatabase.Text) = False Then
                sb.InitialCatalog = _txtDatabase.Text.Trim()
            End If
            If _rbWindows.Checked Then
                sb.IntegratedSecurity = True
            Else
                If String.IsNullOrWhiteSpace(_txtUser.Text) Then
                    MessageBox.Show(MiniCAD.Localization.Loc.T("SqlServerBrowserDialog_Msg_NoUserSpecified"), MiniCAD.Localization.Loc.T("SqlServerBrowserDialog_Title"),
                        MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Return Nothing
                End If
                sb.UserID = _txtUser.Text.Trim()
                ' The user name is trimmed, but the password is taken exactly as typed, so leading
                ' or trailing spaces stay part of it.
                sb.Password = _txtPassword.Text
            End If
            Return sb.ToString()
        End Function

        Private Sub AddSectionLabel(text As String, x As Integer, y As Integer)
            ' Section headings use a bold 9-point font in the main foreground colour, while
            ' AddLabel uses the default font in the dimmer secondary colour.
            Dim lbl As New Label() With {.Text = text, .Location = New Point(x, y), .AutoSize = True, .ForeColor = FgMain, .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)}
            Controls.Add(lbl)
        End Sub

        Private Sub AddLabel(text As String, x As Integer, y As Integer)
            Dim lbl As New Label() With {.Text = text, .Location = New Point(x, y), .AutoSize = True, .ForeColor = FgSub}
            Controls.Add(lbl)
        End Sub

        Private Sub AddSeparator(y As Integer)
            ' The separator is a one-pixel-high panel inset 8 pixels from each side of the client
            ' area.
            Dim pnl As New Panel() With {.Location = New Point(8, y), .Width = ClientSize.Width - 16, .Height = 1, .BackColor = BorderCol}
            Controls.Add(pnl)
        End Sub

        ' ─── SqlDataSourceEnumerator broadcast ──────────────────────────────────
        Private Async Sub OnBroadcastSearch(sender As Object, e As EventArgs)
            ' GetDataSources blocks while it waits for replies, so it runs on the thread pool.
            ' After the Await the code is back on the UI thread, where the list and label can be
            ' updated. The Finally re-enables the buttons whether the search succeeded or threw.
            _btnBroadcast.Enabled = False : _btnScanRange.Enabled = False
            _lblScanStatus.Text = MiniCAD.Localization.Loc.T("SqlServerBrowserDialog_Status_BroadcastSearching")

            Try
                Dim dt As DataTable = Await Task.Run(Function() SqlDataSourceEnumerator.Instance.GetDataSources())
                Dim found As Integer = 0
                For Each row As DataRow In dt.Rows
                    AddServerToList(row("ServerName").ToString(), row("InstanceName").ToString(), row("Version").ToString())
                    ' found counts every returned row, including rows that AddServerToList skips
                    ' as duplicates.
                    found += 1
                Next
                _lblScanStatus.Text = MiniCAD.Localization.Loc.T("SqlServerBrowserDialog_Status_BroadcastDone", found)
            Catch ex As Exception
                _lblScanStatus.Text = MiniCAD.Localization.Loc.T("SqlServerBrowserDialog_Status_BroadcastFailed", ex.Message)
            Finally
                _btnBroadcast.Enabled = True : _btnScanRange.Enabled = True
            End Try
        End Sub

        ' ─── Async SSRP range scan (+ TCP fallback) ─────────────────────────────
        Private _scanDoneCount As Integer = 0

        ''' <summary>
        ''' Requires an IPv4 start address, since BuildIpRange reads exactly four bytes. It then
        ''' launches one ScanHostAsync per address together and waits for all of them with
        ''' Task.WhenAll. Because hosts run in parallel, a scan takes about as long as the slowest
        ''' host, roughly 800 + 1500 ms at most, not that sum times the address count. The shared
        ''' finished-host counter is reset here before any host task starts.
        ''' </summary>
        Private Async Sub OnScanRange(sender As Object, e As EventArgs)
            Dim startIp As IPAddress = Nothing
            If IPAddress.TryParse(_txtStartIp.Text.Trim(), startIp) = False OrElse startIp.AddressFamily <> AddressFamily.InterNetwork Then
                MessageBox.Show(MiniCAD.Localization.Loc.T("SqlServerBrowserDialog_Msg_InvalidStartIp"), MiniCAD.Localization.Loc.T("SqlServerBrowserDialog_Title"),
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return
            End If

            Dim ipList As List(Of String) = BuildIpRange(startIp, Convert.ToInt32(_numCount.Value))
            Dim port As Integer = Convert.ToInt32(_numPort.Value)

            _btnBroadcast.Enabled = False : _btnScanRange.Enabled = False
            _scanDoneCount = 0
            _lblScanStatus.Text = MiniCAD.Localization.Loc.T("SqlServerBrowserDialog_Status_ScanStarting", ipList.Count)

            ' Progress(Of Integer) is created on the UI thread, so its callback runs there and may
            ' set the label text; n is the number of hosts finished so far.
            Dim progress As New Progress(Of Integer)(
                Sub(n)
                    _lblScanStatus.Text = MiniCAD.Localization.Loc.T("SqlServerBrowserDialog_Status_ScanProgress", n, ipList.Count)
                End Sub)

            Try
                ' QuerySqlBrowserAsync and ProbeTcpPortAsync catch their own errors and return an
                ' empty list or False, so one silent or unreachable host does not fail the whole
                ' scan.
                Dim results As List(Of SqlInstanceInfo)() = Await Task.WhenAll(
                    ipList.Select(Function(ip) ScanHostAsync(ip, port, progress)).ToArray()
                )
                Dim found As Integer = 0
                For Each hostResults As List(Of SqlInstanceInfo) In results
                    For Each info As SqlInstanceInfo In hostResults
                        AddServerToList(info.ServerName, info.InstanceName, info.Version)
                        found += 1
                    Next
                Next
                ' found counts every instance returned by the hosts, before AddServerToList drops
                ' duplicates.
                _lblScanStatus.Text = MiniCAD.Localization.Loc.T("SqlServerBrowserDialog_Status_ScanDone", found, ipList.Count)
            Catch ex As Exception
                _lblScanStatus.Text = MiniCAD.Localization.Loc.T("SqlServerBrowserDialog_Status_ScanFailed", ex.Message)
            Finally
                _btnBroadcast.Enabled = True : _btnScanRange.Enabled = True
            End Try
        End Sub

        ''' <summary>
        ''' Scans a single host. First tries SSRP (UDP 1434), then falls back to a
        ''' raw TCP connection attempt on the user-specified port (default 1433).
        ''' </summary>
        Private Async Function ScanHostAsync(ip As String, port As Integer, progress As IProgress(Of Integer)) As Task(Of List(Of SqlInstanceInfo))
            ' The SSRP query gets 800 ms. The slower 1500 ms TCP probe runs only when that query
            ' yields no instance: no reply, no instance names in the reply, or an error.
            Dim result As List(Of SqlInstanceInfo) = Await QuerySqlBrowserAsync(ip, 800)

            If result.Count = 0 Then
                Dim reachable As Boolean = Await ProbeTcpPortAsync(ip, port, 1500)
                If reachable Then
                    Dim serverName As String = If(port = 1433, ip, ip & "," & port)
                    result.Add(New SqlInstanceInfo() With {
                        .ServerName = serverName,
                        .InstanceName = "",
                        .Version = MiniCAD.Localization.Loc.T("SqlServerBrowserDialog_Version_TcpDetected", port)
                    })
                End If
            End If

            ' Each host reports exactly once, after both stages, so the counter ends at the
            ' address count. Interlocked.Increment keeps the shared count exact even if host tasks
            ' finish on different threads.
            progress.Report(Interlocked.Increment(_scanDoneCount))
            Return result
        End Function

        ''' <summary>Tries to open a TCP connection to ip:port; returns True if it succeeds.</summary>
        Private Shared Async Function ProbeTcpPortAsync(ip As String, port As Integer, timeoutMs As Integer) As Task(Of Boolean)
            ' Races the connect against a delay. A refused connection also completes the connect
            ' task first, so tcp.Connected is checked too, and only a finished, connected socket
            ' counts. On timeout the Using disposes the client, abandoning the pending connect;
            ' any exception yields False.
            Try
                Using tcp As New TcpClient()
                    Dim connectTask As Task = tcp.ConnectAsync(ip, port)
                    Dim winner As Task = Await Task.WhenAny(connectTask, Task.Delay(timeoutMs))
                    Return winner Is connectTask AndAlso tcp.Connected
                End Using
            Catch
                Return False
            End Try
        End Function

        ''' <summary>Queries UDP port 1434 with SSRP command 0x02.</summary>
        Private Shared Async Function QuerySqlBrowserAsync(ip As String, timeoutMs As Integer) As Task(Of List(Of SqlInstanceInfo))
            ' Sends a single-byte request to the SQL Server Browser port and waits up to timeoutMs
            ' for one reply datagram. The reply's first three bytes are skipped as a header, and
            ' the rest is decoded as ASCII text for ParseSsrpResponse. A timeout, a send error or
            ' an unparsable address leaves the list empty, which ScanHostAsync treats as its cue
            ' to run the TCP probe.
            Dim result As New List(Of SqlInstanceInfo)()
            Try
                Using udp As New UdpClient()
                    Dim payload As Byte() = New Byte() {&H2}
                    Dim ep As New IPEndPoint(IPAddress.Parse(ip), 1434)
                    udp.Send(payload, payload.Length, ep)
                    Dim recvTask As Task(Of UdpReceiveResult) = udp.ReceiveAsync()
                    If Await Task.WhenAny(recvTask, Task.Delay(timeoutMs)) Is recvTask Then
                        ' Reading Result here does not wait, because WhenAny has already shown
                        ' that the receive task finished.
                        Dim buf As Byte() = recvTask.Result.Buffer
                        ' A reply of three bytes or fewer carries no text after the header and is
                        ' ignored.
                        If buf.Length > 3 Then
                            Dim text As String = Encoding.ASCII.GetString(buf, 3, buf.Length - 3)
                            ParseSsrpResponse(ip, text, result)
                        End If
                    End If
                End Using
            Catch
            End Try
            Return result
        End Function

        ' ─── Test Connection ─────────────────────────────────────────────────────
        Private Async Sub OnTestConnection(sender As Object, e As EventArgs)
            ' Builds the connection string with the same checks as OK, so a missing server or user
            ' stops the test with a message before anything changes. The connection is opened on
            ' the thread pool to keep the dialog responsive, then disposed at once. The result
            ' label shows success in green or the exception message in orange-red, and only the
            ' Test button is disabled meanwhile.
            Dim cs As String = BuildConnectionString()
            If cs Is Nothing Then Return
            _btnTest.Enabled = False : _lblTestResult.ForeColor = FgSub
            _lblTestResult.Text = MiniCAD.Localization.Loc.T("SqlServerBrowserDialog_Status_TestInProgress")
            Try
                Await Task.Run(
                    Sub()
                        Using conn As New Data.SqlClient.SqlConnection(cs)
                            conn.Open()
                        End Using
                    End Sub)
                _lblTestResult.ForeColor = Color.LimeGreen
                _lblTestResult.Text = MiniCAD.Localization.Loc.T("SqlServerBrowserDialog_Status_TestSuccess")
            Catch ex As Exception
                _lblTestResult.ForeColor = Color.OrangeRed
                _lblTestResult.Text = MiniCAD.Localization.Loc.T("SqlServerBrowserDialog_Status_TestFailed", ex.Message)
            Finally
                _btnTest.Enabled = True
            End Try
        End Sub

    End Class
End Namespace
