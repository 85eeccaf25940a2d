' Stand-in for MiniCAD's update server: serves the files of one folder over HTTP on 127.0.0.1,
' that is version.json ({"version", "fileName", "releaseNotes"}) and the update zip it names,
' the two files UpdateChecker and UpdateApplier ask for.
' usage: UpdateServer <port> <folder>
Module UpdateServer

    Sub Main(args As String())
        Dim port = CInt(args(0))
        Dim folder = Path.GetFullPath(args(1))
        Using listener As New HttpListener()
            listener.Prefixes.Add($"http://127.0.0.1:{port}/")
            listener.Start()
            Console.WriteLine($"update server on http://127.0.0.1:{port}/ serving {folder}")
            While True
                Dim ctx = listener.GetContext()
                ' Only the file name counts, so any path prefix (such as /update/) reaches the folder.
                Dim name = Path.GetFileName(Uri.UnescapeDataString(ctx.Request.Url.AbsolutePath))
                Dim file = Path.Combine(folder, name)
                If ctx.Request.HttpMethod = "GET" AndAlso name.Length > 0 AndAlso IO.File.Exists(file) Then
                    Dim bytes = IO.File.ReadAllBytes(file)
                    ctx.Response.ContentType = If(name.EndsWith(".json", StringComparison.OrdinalIgnoreCase), "application/json", "application/octet-stream")
                    ctx.Response.ContentLength64 = bytes.Length
                    ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                Else
                    ctx.Response.StatusCode = 404
                End If
                ctx.Response.Close()
            End While
        End Using
    End Sub

End Module
