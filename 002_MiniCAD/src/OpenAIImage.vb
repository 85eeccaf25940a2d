' Sends a prompt and one or more local reference images as multipart form data to an images/edits
' endpoint, authenticated with the bearer key given to the constructor, and returns the first
' generated image as a Bitmap. Every file is validated before any network call. The base URL comes
' from AppSettings and falls back to the public endpoint.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json.Linq

Namespace MiniCAD
Public Class OpenAIImage
    Private ReadOnly _ApiKey As String

    Public Sub New(ApiKey As String)
        _ApiKey = ApiKey
    End Sub

    ''' <summary>
    ''' Matching ignores case; any other extension, including none, is labelled JPEG.
    ''' </summary>
    Private Shared Function GetMimeType(FilePath As String) As String
        Dim ext = IO.Path.GetExtension(FilePath).ToLowerInvariant()
        Select Case ext
            Case ".png" : Return "image/png"
            Case ".webp" : Return "image/webp"
            Case Else : Return "image/jpeg"
        End Select
    End Function

    Public Async Function GenerateRenderingAsync(Prompt As String, ImageFiles As IEnumerable(Of String),
                                                 Optional Size As String = "1536x1024",
                                                 Optional Quality As String = "high") As Task(Of Bitmap)
        ' Materialised once so the count check, existence check and upload loop all see the same
        ' list.
        Dim files = ImageFiles.ToList()
        If files.Count = 0 Then Throw New ArgumentException("Nessuna immagine di riferimento specificata.")
        For Each f In files
            If Not IO.File.Exists(f) Then Throw New IO.FileNotFoundException(f)
        Next

        ' A timeout overrun surfaces as TaskCanceledException, which the send block below rewraps.
        Using http As New HttpClient()
            http.Timeout = TimeSpan.FromMinutes(5)
            http.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", _ApiKey)

            Using form As New MultipartFormDataContent()
                form.Add(New StringContent("gpt-image-1"), "model")
                form.Add(New StringContent(Prompt), "prompt")
                form.Add(New StringContent(Size), "size")
                form.Add(New StringContent(Quality), "quality")

                ' Every file is added under the same repeated field name image[], with its own
                ' file name.
                For Each imgPath In files
                    Dim bytes = IO.File.ReadAllBytes(imgPath)
                    Dim imgContent As New ByteArrayContent(bytes)
                    imgContent.Headers.ContentType = New MediaTypeHeaderValue(GetMimeType(imgPath))
                    form.Add(imgContent, "image[]", IO.Path.GetFileName(imgPath))
                Next

                Dim response As HttpResponseMessage
                Try
                    ' A trailing slash is trimmed so appending "/images/edits" never yields a
                    ' double slash.
                    Dim baseUrl = If(String.IsNullOrWhiteSpace(Drawing.AppSettings.OpenAiBaseUrl), "https://api.openai.com/v1", Drawing.AppSettings.OpenAiBaseUrl.TrimEnd("/"c))
                    response = Await http.PostAsync(baseUrl & "/images/edits", form)
                Catch ex As TaskCanceledException
                    Throw New Exception("La richiesta ha superato il timeout di 5 minuti. Riprova con meno immagini di riferimento o una risoluzione inferiore.", ex)
                End Try
                ' The body is read before the status check so the server's error text becomes the
                ' exception message.
                Dim body = Await response.Content.ReadAsStringAsync()

                If Not response.IsSuccessStatusCode Then
                    Throw New Exception(body)
                End If

                Dim json = JObject.Parse(body)
                ' Only the first result's base64 payload is used; any further results are ignored.
                Dim b64 = json("data")(0)("b64_json").ToString()
                Dim imgBytes = Convert.FromBase64String(b64)

                Using ms As New IO.MemoryStream(imgBytes)
                    Using img = Image.FromStream(ms)
                        ' Copying into a new Bitmap keeps the result valid after the stream and
                        ' source Image are disposed.
                        Return New Bitmap(img)
                    End Using
                End Using
            End Using
        End Using
    End Function
End Class
End Namespace
