Imports System.Net
Imports System.Net.Sockets

''' <summary>Starts one of the stand-in servers from stubs/ on a free port of 127.0.0.1 for a test.</summary>
Friend Class StandInServer
    Implements IDisposable

    Private _process As Process
    Public ReadOnly Port As Integer

    Public Sub New(project As String, Optional extraArgs As String = "")
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim exe = Directory.GetFiles(Path.Combine(Ui.RepoRoot(), "stubs", project, "bin"), "*.exe", SearchOption.AllDirectories).First()
        _process = Process.Start(New ProcessStartInfo("mono", $"""{exe}"" {Port} {extraArgs}") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' The server prints one line once it listens.
        _process.StandardOutput.ReadLine()
    End Sub

    Public ReadOnly Property BaseUrl As String
        Get
            Return $"http://127.0.0.1:{Port}/"
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        If _process Is Nothing Then Return
        If Not _process.HasExited Then _process.Kill()
        _process.Dispose()
        _process = Nothing
    End Sub
End Class
