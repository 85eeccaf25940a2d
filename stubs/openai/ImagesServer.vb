' Stand-in for the OpenAI images API: answers POST /v1/images/edits on 127.0.0.1. The AI model is
' not rebuilt: the answer is an image made from the first uploaded one (fitted to the asked size
' and warm-toned), returned as "b64_json" like the real API. A request without a bearer key gets
' 401 and a request without an image gets 400, with the API's error body.
' usage: ImagesServer <port>
Imports System.Drawing.Imaging
Imports System.Text

Module ImagesServer

    Sub Main(args As String())
        Dim port = CInt(args(0))
        Using listener As New HttpListener()
            listener.Prefixes.Add($"http://127.0.0.1:{port}/")
            listener.Start()
            Console.WriteLine($"images API on http://127.0.0.1:{port}/v1/")
            While True
                Dim ctx = listener.GetContext()
                Try
                    Handle(ctx)
                Catch ex As Exception
                    Reply(ctx, 500, ErrorBody(ex.Message))
                End Try
            End While
        End Using
    End Sub

    Private Sub Handle(ctx As HttpListenerContext)
        Dim req = ctx.Request
        If req.HttpMethod <> "POST" OrElse Not req.Url.AbsolutePath.EndsWith("/images/edits") Then
            Reply(ctx, 404, ErrorBody("Unknown request " & req.Url.AbsolutePath))
            Return
        End If
        Dim auth = If(req.Headers("Authorization"), "")
        ' Any non-empty bearer token passes here, while the real API refuses an unknown key with
        ' 401.
        If Not auth.StartsWith("Bearer ") OrElse auth.Substring(7).Trim().Length = 0 Then
            Reply(ctx, 401, ErrorBody("You didn't provide an API key."))
            Return
        End If
        Dim body As Byte()
        Using ms As New MemoryStream()
            req.InputStream.CopyTo(ms)
            body = ms.ToArray()
        End Using
        Dim boundary = req.ContentType.Split(";"c).Select(Function(p) p.Trim()).First(Function(p) p.StartsWith("boundary=")).Substring(9).Trim(""""c)
        Dim parts = ReadParts(body, boundary)
        ' Only a part named image[] is read, and prompt, mask and n are ignored, so the prompt
        ' never changes the result, unlike the real endpoint, which edits the image as the prompt
        ' asks.
        Dim image = parts.FirstOrDefault(Function(p) p.Name = "image[]")
        If image Is Nothing Then
            Reply(ctx, 400, ErrorBody("An image is required."))
            Return
        End If
        Dim size = parts.Where(Function(p) p.Name = "size").Select(Function(p) Encoding.UTF8.GetString(p.Data)).FirstOrDefault()
        Dim b64 = Convert.ToBase64String(Render(image.Data, size))
        ' Always one data item, where the real API returns n images when n is asked.
        Reply(ctx, 200, "{""created"":" & DateTimeOffset.UtcNow.ToUnixTimeSeconds() & ",""data"":[{""b64_json"":""" & b64 & """}]}")
    End Sub

    Private Class Part
        Public Name As String
        Public Data As Byte()
    End Class

    ''' <summary>The parts of a multipart/form-data body: each part's form name and its bytes.</summary>
    Private Function ReadParts(body As Byte(), boundary As String) As List(Of Part)
        Dim parts As New List(Of Part)
        Dim marker = Encoding.ASCII.GetBytes("--" & boundary)
        Dim pos = IndexOf(body, marker, 0)
        While pos >= 0
            Dim start = pos + marker.Length + 2
            Dim nextPos = IndexOf(body, marker, start)
            If nextPos < 0 Then Exit While
            Dim headerEnd = IndexOf(body, Encoding.ASCII.GetBytes(vbCrLf & vbCrLf), start)
            Dim headers = Encoding.UTF8.GetString(body, start, headerEnd - start)
            Dim nameAt = headers.IndexOf("name=")
            Dim name = headers.Substring(nameAt + 5).Split(";"c, ControlChars.Cr)(0).Trim().Trim(""""c)
            Dim dataStart = headerEnd + 4
            Dim data(nextPos - 2 - dataStart - 1) As Byte
            Array.Copy(body, dataStart, data, 0, data.Length)
            parts.Add(New Part With {.Name = name, .Data = data})
            pos = nextPos
        End While
        Return parts
    End Function

    Private Function IndexOf(data As Byte(), pattern As Byte(), from As Integer) As Integer
        For i = from To data.Length - pattern.Length
            Dim j = 0
            While j < pattern.Length AndAlso data(i + j) = pattern(j)
                j += 1
            End While
            If j = pattern.Length Then Return i
        Next
        Return -1
    End Function

    ''' <summary>The uploaded image fitted to the asked size ("auto" keeps its own) and warm-toned, as PNG.</summary>
    Private Function Render(source As Byte(), size As String) As Byte()
        Using input = Image.FromStream(New MemoryStream(source))
            Dim w = input.Width, h = input.Height
            ' Any WxH size is drawn here, while the real API accepts only its listed sizes and
            ' answers 400 to others.
            If size IsNot Nothing AndAlso size.Contains("x") Then
                w = CInt(size.Split("x"c)(0)) : h = CInt(size.Split("x"c)(1))
            End If
            Using output As New Bitmap(w, h)
                Using g = Graphics.FromImage(output)
                    Dim tone As New ColorMatrix(New Single()() {
                        New Single() {0.9F, 0.1F, 0.05F, 0, 0}, New Single() {0.2F, 0.8F, 0.1F, 0, 0},
                        New Single() {0.05F, 0.1F, 0.7F, 0, 0}, New Single() {0, 0, 0, 1, 0},
                        New Single() {0.08F, 0.05F, 0.0F, 0, 1}})
                    Using attrs As New ImageAttributes()
                        attrs.SetColorMatrix(tone)
                        g.DrawImage(input, New Rectangle(0, 0, w, h), 0, 0, input.Width, input.Height, GraphicsUnit.Pixel, attrs)
                    End Using
                End Using
                Using ms As New MemoryStream()
                    output.Save(ms, ImageFormat.Png)
                    Return ms.ToArray()
                End Using
            End Using
        End Using
    End Function

    Private Function ErrorBody(message As String) As String
        Return "{""error"":{""message"":""" & message.Replace("\", "\\").Replace("""", "\""") & """,""type"":""invalid_request_error""}}"
    End Function

    Private Sub Reply(ctx As HttpListenerContext, status As Integer, json As String)
        Dim bytes = Encoding.UTF8.GetBytes(json)
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "application/json"
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
    End Sub

End Module
