Imports System.Globalization
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Web.Script.Serialization

''' <summary>
''' Client side of the licence web API (same server as LicenseAdminApiClient, authenticated
''' with the customer's API key): the licence row and the notices (avvisi) for a customer.
''' </summary>
Public NotInheritable Class LicenseApiClient

    ''' <summary>
    ''' Shared by every call for request bodies and responses. MaxJsonLength is raised to
    ''' Integer.MaxValue so a long response is not refused by the serializer's default length limit.
    ''' </summary>
    Private Shared ReadOnly Serializer As New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}

    ''' <summary>
    ''' The class has only shared members and is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Sends one request synchronously and returns the body text. Base URL and path are joined with
    ''' exactly one slash, so "base/" with "/api/x" gives "base/api/x". A 404 gives Nothing only
    ''' when allowNotFound is set. Any other failure status throws InvalidOperationException with
    ''' the code and the server's text.
    ''' </summary>
    Private Shared Function Send(method As HttpMethod, apiBaseUrl As String, apiKey As String, relativePath As String, body As Object,
                                 Optional allowNotFound As Boolean = False) As String
        ' Each call gets its own client with a 30-second timeout, and every request it sends
        ' carries the API key header.
        Using c As New HttpClient With {.Timeout = TimeSpan.FromSeconds(30)}
            c.DefaultRequestHeaders.Add("X-Api-Key", apiKey)
            Using req = New HttpRequestMessage(method, apiBaseUrl.TrimEnd("/"c) & "/" & relativePath.TrimStart("/"c))
                If body IsNot Nothing Then
                    ' Only a non-null body is serialized to JSON and attached, so GET calls send
                    ' no content.
                    req.Content = New StringContent(Serializer.Serialize(body), Encoding.UTF8, "application/json")
                End If
                ' GetAwaiter().GetResult() keeps callers synchronous. A timeout or network failure
                ' is thrown from here.
                Dim resp = c.SendAsync(req).GetAwaiter().GetResult()
                ' The body is read before the status is checked so that the error message can
                ' include it.
                Dim text = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                ' This check comes before the success check, so with allowNotFound a 404 returns
                ' Nothing instead of throwing.
                If allowNotFound AndAlso resp.StatusCode = HttpStatusCode.NotFound Then Return Nothing
                If Not resp.IsSuccessStatusCode Then
                    Throw New InvalidOperationException($"Chiamata API licenze fallita ({CInt(resp.StatusCode)}): {text}")
                End If
                Return text
            End Using
        End Using
    End Function

    ''' <summary>The customer's licence row, or Nothing when the server does not know the customer.</summary>
    Public Shared Function FetchLicense(apiBaseUrl As String, apiKey As String, tableName As String, codiceCliente As String) As LicenseRecord
        ' A null table name or customer code is sent as an empty value. allowNotFound is True, so
        ' an unknown customer gives Nothing, not an exception.
        Dim json = Send(HttpMethod.Get, apiBaseUrl, apiKey,
                        $"api/License.ashx?tableName={Uri.EscapeDataString(If(tableName, ""))}&codiceCliente={Uri.EscapeDataString(If(codiceCliente, ""))}",
                        Nothing, True)
        ' Covers both the 404 result and an empty success body.
        If String.IsNullOrEmpty(json) Then Return Nothing
        Dim d = Serializer.Deserialize(Of Dictionary(Of String, Object))(json)
        ' A missing key, a null value, or text that Boolean.TryParse rejects (such as "1") all
        ' yield the fallback. The first three modules default to on and the standalone one to off.
        Dim flag = Function(key As String, fallback As Boolean) As Boolean
                       Dim raw As Object = Nothing
                       Dim b As Boolean
                       If d.TryGetValue(key, raw) AndAlso raw IsNot Nothing AndAlso Boolean.TryParse(raw.ToString(), b) Then Return b
                       Return fallback
                   End Function
        ' The first four keys are required: a missing key throws KeyNotFoundException, and the
        ' date must parse under the invariant culture. DataInserimento is left unset on this path.
        Return New LicenseRecord With {
            .CodiceCliente = CStr(d("CodiceCliente")),
            .RagioneSociale = CStr(d("RagioneSociale")),
            .DataFineLicenza = DateTime.Parse(CStr(d("DataFineLicenza")), CultureInfo.InvariantCulture),
            .NumeroLicenze = CInt(d("NumeroLicenze")),
            .ModuloOfferteMenu = flag("ModuloOfferteMenu", True),
            .ModuloGraficoASOfferte = flag("ModuloGraficoASOfferte", True),
            .ModuloStampaOfferta = flag("ModuloStampaOfferta", True),
            .ModuloASofferteStandalone = flag("ModuloASofferteStandalone", False)
        }
    End Function

    ''' <summary>
    ''' No allowNotFound here, so a 404 throws. TuttiIClienti is not filled from this response.
    ''' </summary>
    Public Shared Function FetchPendingForClient(apiBaseUrl As String, apiKey As String, tableName As String, codiceCliente As String,
                                                 machineName As String, userName As String) As List(Of AvvisoRecord)
        Dim json = Send(HttpMethod.Get, apiBaseUrl, apiKey,
                        $"api/Avvisi.ashx?tableName={Uri.EscapeDataString(If(tableName, ""))}&codiceCliente={Uri.EscapeDataString(If(codiceCliente, ""))}" &
                        $"&machineName={Uri.EscapeDataString(If(machineName, ""))}&userName={Uri.EscapeDataString(If(userName, ""))}", Nothing)
        Dim result As New List(Of AvvisoRecord)
        ' The response must be a JSON array of objects, and each item needs AvvisoId as Guid text.
        ' An empty array gives an empty list.
        For Each item In Serializer.Deserialize(Of Object())(json)
            Dim d = DirectCast(item, Dictionary(Of String, Object))
            result.Add(New AvvisoRecord With {
                .AvvisoId = Guid.Parse(CStr(d("AvvisoId"))),
                .Messaggio = CStr(d("Messaggio")),
                .DataCreazione = DateTime.Parse(CStr(d("DataCreazione")), CultureInfo.InvariantCulture)
            })
        Next
        Return result
    End Function

    ''' <summary>
    ''' The reading is posted as one JSON object with these property names. The response text is
    ''' discarded, and a failure status throws from Send.
    ''' </summary>
    Public Shared Sub MarkAsRead(apiBaseUrl As String, apiKey As String, tableName As String, avvisoId As Guid, codiceCliente As String,
                                 machineName As String, userName As String)
        Send(HttpMethod.Post, apiBaseUrl, apiKey, "api/AvvisiRead.ashx",
             New With {.TableName = tableName, .AvvisoId = avvisoId, .CodiceCliente = codiceCliente,
                       .MachineName = machineName, .UserName = userName})
    End Sub

End Class
