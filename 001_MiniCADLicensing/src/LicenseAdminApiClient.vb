' Wraps an HTTP admin API for licenses and notices ("Avvisi") in shared, blocking methods. Every
' public method goes through Send, which builds the URL, adds the admin key header, serializes any
' body to JSON, waits for the reply and throws on a non-success status. Read methods deserialize
' the returned JSON into dictionaries and map them onto record types. License replies go through
' ParseLicense, whose boolean helpers fill in defaults for absent module flags. No state is kept
' between calls except the shared serializer, and each call creates and disposes its own
' HttpClient.
Imports System.Globalization
Imports System.Net.Http
Imports System.Text
Imports System.Web.Script.Serialization

''' <summary>
''' Admin API client.
''' </summary>
Public NotInheritable Class LicenseAdminApiClient

    ''' <summary>
    ''' MaxJsonLength is raised to Integer.MaxValue so that large list replies do not exceed the
    ''' JavaScriptSerializer default limit and throw during deserialization.
    ''' </summary>
    Private Shared ReadOnly Serializer As New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}

    ''' <summary>
    ''' The private constructor stops instantiation, because the class exposes only shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    Private Shared Function CreateClient() As HttpClient
        ' Each request gets a new client with a 30-second timeout, so a slower server shows up as
        ' a cancellation exception from SendAsync.
        Return New HttpClient With {.Timeout = TimeSpan.FromSeconds(30)}
    End Function

    Private Shared Function BuildUrl(apiBaseUrl As String, relativePath As String) As String
        Return apiBaseUrl.TrimEnd("/"c) & "/" & relativePath.TrimStart("/"c)
    End Function

    Private Shared Function UrlEncode(s As String) As String
        ' Nothing becomes an empty string, so a missing table name yields "tableName=" instead of
        ' an exception.
        Return Uri.EscapeDataString(If(s, ""))
    End Function

    Private Shared Function Send(method As HttpMethod, apiBaseUrl As String, adminKey As String, relativePath As String, body As Object) As String
        Using c = CreateClient()
            ' Putting the key on the client's default headers affects only this request, because
            ' the client is disposed when the call ends.
            c.DefaultRequestHeaders.Add("X-Admin-Key", adminKey)
            Using req = New HttpRequestMessage(method, BuildUrl(apiBaseUrl, relativePath))
                ' GET calls pass Nothing as the body, so they send no content.
                If body IsNot Nothing Then
                    req.Content = New StringContent(Serializer.Serialize(body), Encoding.UTF8, "application/json")
                End If
                ' This blocks on the async call. The body is read before the status is checked, so
                ' the server's error text can go into the exception.
                Dim resp = c.SendAsync(req).GetAwaiter().GetResult()
                Dim text = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                If Not resp.IsSuccessStatusCode Then
                    ' Every non-2xx reply becomes an InvalidOperationException whose Italian
                    ' message holds the numeric status code and the raw reply body.
                    Throw New InvalidOperationException($"Chiamata API amministrazione fallita ({CInt(resp.StatusCode)}): {text}")
                End If
                Return text
            End Using
        End Using
    End Function

    Public Shared Sub [Setup](apiBaseUrl As String, adminKey As String, tableName As String)
        ' Only the table name is sent, and the reply text is discarded.
        Send(HttpMethod.Post, apiBaseUrl, adminKey, "api/admin/Setup.ashx",
             New With {.TableName = tableName})
    End Sub

    Public Shared Function UpsertLicense(apiBaseUrl As String, adminKey As String, tableName As String, rec As LicenseRecord) As LicenseRecord
        ' The anonymous payload is built by an immediately invoked lambda. The date goes out as
        ' yyyy-MM-dd, so any time of day is dropped. The reply is parsed as one license object, so
        ' the returned record can carry DataInserimento and ApiKey values that rec did not supply.
        Dim json = Send(HttpMethod.Post, apiBaseUrl, adminKey, "api/admin/Licenses.ashx",
                (Function() New With {
                    .TableName = tableName,
                    .CodiceCliente = rec.CodiceCliente,
                    .RagioneSociale = rec.RagioneSociale,
                    .DataFineLicenza = rec.DataFineLicenza.ToString("yyyy-MM-dd"),
                    .NumeroLicenze = rec.NumeroLicenze,
                    .ModuloOfferteMenu = rec.ModuloOfferteMenu,
                    .ModuloGraficoASOfferte = rec.ModuloGraficoASOfferte,
                    .ModuloStampaOfferta = rec.ModuloStampaOfferta,
                    .ModuloASofferteStandalone = rec.ModuloASofferteStandalone
                })())
        Return ParseLicense(Serializer.Deserialize(Of Dictionary(Of String, Object))(json))
    End Function

    Public Shared Function ListLicenses(apiBaseUrl As String, adminKey As String, tableName As String) As List(Of LicenseRecord)
        Dim json = Send(HttpMethod.[Get], apiBaseUrl, adminKey,
                        $"api/admin/Licenses.ashx?tableName={UrlEncode(tableName)}", Nothing)
        Dim result As New List(Of LicenseRecord)
        ' The reply must be a JSON array of objects. JavaScriptSerializer turns each element into
        ' a dictionary, and DirectCast throws InvalidCastException if an element is not an object.
        For Each item In Serializer.Deserialize(Of Object())(json)
            result.Add(ParseLicense(DirectCast(item, Dictionary(Of String, Object))))
        Next
        Return result
    End Function

    Public Shared Sub UpdateLicense(apiBaseUrl As String, adminKey As String, tableName As String, rec As LicenseRecord)
        ' The payload is the same as in UpsertLicense but goes to a different endpoint, and the
        ' reply is ignored.
        Send(HttpMethod.Post, apiBaseUrl, adminKey, "api/admin/LicensesEdit.ashx",
             (Function() New With {
                .TableName = tableName,
                .CodiceCliente = rec.CodiceCliente,
                .RagioneSociale = rec.RagioneSociale,
                .DataFineLicenza = rec.DataFineLicenza.ToString("yyyy-MM-dd"),
                .NumeroLicenze = rec.NumeroLicenze,
                .ModuloOfferteMenu = rec.ModuloOfferteMenu,
                .ModuloGraficoASOfferte = rec.ModuloGraficoASOfferte,
                .ModuloStampaOfferta = rec.ModuloStampaOfferta,
                .ModuloASofferteStandalone = rec.ModuloASofferteStandalone
            })())
    End Sub

    Public Shared Sub DeleteLicense(apiBaseUrl As String, adminKey As String, tableName As String, codiceCliente As String)
        ' Deletion is a POST to the revoke endpoint keyed by customer code. No reply data is
        ' returned to the caller.
        Send(HttpMethod.Post, apiBaseUrl, adminKey, "api/admin/LicensesRevoke.ashx",
             New With {.TableName = tableName, .CodiceCliente = codiceCliente})
    End Sub

#Region "Avvisi (admin API)"

    Public Shared Function CreateAvviso(apiBaseUrl As String, adminKey As String, tableName As String,
                                        messaggio As String, tuttiIClienti As Boolean,
                                        clientiDestinatari As IEnumerable(Of String)) As Guid
        ' ToArray needs clientiDestinatari to be non-null even when tuttiIClienti is True. Passing
        ' Nothing throws ArgumentNullException before any request is made.
        Dim json = Send(HttpMethod.Post, apiBaseUrl, adminKey, "api/admin/Avvisi.ashx",
             (Function() New With {
                .TableName = tableName,
                .Messaggio = messaggio,
                .TuttiIClienti = tuttiIClienti,
                .ClientiDestinatari = clientiDestinatari.ToArray()
            })())
        Dim d = Serializer.Deserialize(Of Dictionary(Of String, Object))(json)
        ' The reply must contain AvvisoId as a GUID string. Otherwise Guid.Parse throws
        ' FormatException, or the indexer throws KeyNotFoundException.
        Return Guid.[Parse](CStr(d("AvvisoId")))
    End Function

    Public Shared Function ListAvvisi(apiBaseUrl As String, adminKey As String, tableName As String) As List(Of AvvisoRecord)
        Dim json = Send(HttpMethod.[Get], apiBaseUrl, adminKey,
                        $"api/admin/Avvisi.ashx?tableName={UrlEncode(tableName)}", Nothing)
        Dim result As New List(Of AvvisoRecord)
        For Each item In Serializer.Deserialize(Of Object())(json)
            Dim d = DirectCast(item, Dictionary(Of String, Object))
            ' Dates are parsed with the invariant culture, so the same reply string gives the same
            ' DateTime whatever the machine locale. CBool and CInt convert the deserialized JSON
            ' boolean and number.
            Dim a As New AvvisoRecord With {
                .AvvisoId = Guid.[Parse](CStr(d("AvvisoId"))),
                .Messaggio = CStr(d("Messaggio")),
                .DataCreazione = DateTime.Parse(CStr(d("DataCreazione")), CultureInfo.InvariantCulture),
                .TuttiIClienti = CBool(d("TuttiIClienti")),
                .NumeroLetture = CInt(d("NumeroLetture"))
            }
            Dim cds As Object = Nothing
            ' The recipient list is optional. If the key is absent or null, ClientiDestinatari is
            ' left as the record initializes it.
            If d.TryGetValue("ClientiDestinatari", cds) AndAlso cds IsNot Nothing Then
                For Each c In DirectCast(cds, IEnumerable)
                    a.ClientiDestinatari.Add(CStr(c))
                Next
            End If
            result.Add(a)
        Next
        Return result
    End Function

    Public Shared Sub DeleteAvviso(apiBaseUrl As String, adminKey As String, tableName As String, avvisoId As Guid)
        Send(HttpMethod.Post, apiBaseUrl, adminKey, "api/admin/AvvisiRemove.ashx",
             New With {.TableName = tableName, .AvvisoId = avvisoId})
    End Sub

    Public Shared Function ListLetture(apiBaseUrl As String, adminKey As String, tableName As String, avvisoId As Guid) As List(Of AvvisoLetturaRecord)
        ' The Guid is interpolated in its default hyphenated form, which contains only hex digits
        ' and hyphens, so it needs no URL encoding.
        Dim json = Send(HttpMethod.[Get], apiBaseUrl, adminKey,
                        $"api/admin/AvvisiLetture.ashx?tableName={UrlEncode(tableName)}&avvisoId={avvisoId}", Nothing)
        Dim result As New List(Of AvvisoLetturaRecord)
        For Each item In Serializer.Deserialize(Of Object())(json)
            Dim d = DirectCast(item, Dictionary(Of String, Object))
            result.Add(New AvvisoLetturaRecord With {
                .CodiceCliente = CStr(d("CodiceCliente")),
                .RagioneSociale = CStr(d("RagioneSociale")),
                .MachineName = CStr(d("MachineName")),
                .UserName = CStr(d("UserName")),
                .DataLettura = DateTime.Parse(CStr(d("DataLettura")), CultureInfo.InvariantCulture)
            })
        Next
        Return result
    End Function

    Public Shared Function ListDestinatariNonConfermati(apiBaseUrl As String, adminKey As String, tableName As String, avvisoId As Guid, tuttiIClienti As Boolean) As List(Of AvvisoDestinatarioPendente)
        ' The Boolean is interpolated through ToString, so the query carries "True" or "False".
        Dim json = Send(HttpMethod.[Get], apiBaseUrl, adminKey,
                        $"api/admin/AvvisiNonConfermati.ashx?tableName={UrlEncode(tableName)}&avvisoId={avvisoId}&tuttiIClienti={tuttiIClienti}", Nothing)
        Dim result As New List(Of AvvisoDestinatarioPendente)
        For Each item In Serializer.Deserialize(Of Object())(json)
            Dim d = DirectCast(item, Dictionary(Of String, Object))
            result.Add(New AvvisoDestinatarioPendente With {
                .CodiceCliente = CStr(d("CodiceCliente")),
                .RagioneSociale = CStr(d("RagioneSociale"))
            })
        Next
        Return result
    End Function

#End Region

#Region "Parse helpers"

    ''' <summary>
    ''' Required keys are read with the indexer and throw KeyNotFoundException when missing. ApiKey
    ''' is optional and defaults to an empty string. When absent, the first three module flags
    ''' default to True and the standalone flag defaults to False.
    ''' </summary>
    Private Shared Function ParseLicense(dict As Dictionary(Of String, Object)) As LicenseRecord
        Return New LicenseRecord With {
            .CodiceCliente = CStr(dict("CodiceCliente")),
            .RagioneSociale = CStr(dict("RagioneSociale")),
            .DataFineLicenza = DateTime.Parse(CStr(dict("DataFineLicenza")), CultureInfo.InvariantCulture),
            .NumeroLicenze = CInt(dict("NumeroLicenze")),
            .DataInserimento = DateTime.Parse(CStr(dict("DataInserimento")), CultureInfo.InvariantCulture),
            .ApiKey = If(dict.ContainsKey("ApiKey"), CStr(dict("ApiKey")), ""),
            .ModuloOfferteMenu = ParseBoolDefaultTrue(dict, "ModuloOfferteMenu"),
            .ModuloGraficoASOfferte = ParseBoolDefaultTrue(dict, "ModuloGraficoASOfferte"),
            .ModuloStampaOfferta = ParseBoolDefaultTrue(dict, "ModuloStampaOfferta"),
            .ModuloASofferteStandalone = ParseBoolDefaultFalse(dict, "ModuloASofferteStandalone")
        }
    End Function

    ''' <summary>
    ''' The checks run in order. A missing or null value gives True, and a real Boolean is returned
    ''' as is. Anything else goes through Boolean.TryParse, so "false" gives False, while "no" fails
    ''' to parse and falls back to True.
    ''' </summary>
    Private Shared Function ParseBoolDefaultTrue(dict As Dictionary(Of String, Object), key As String) As Boolean
        Dim raw As Object = Nothing
        If Not dict.TryGetValue(key, raw) OrElse raw Is Nothing Then Return True
        If TypeOf raw Is Boolean Then Return CBool(raw)
        Dim b As Boolean
        If Boolean.TryParse(raw.ToString(), b) Then Return b
        Return True
    End Function

    ''' <summary>
    ''' This mirrors the helper above with False as the fallback. Boolean.TryParse ignores case, so
    ''' "TRUE" gives True, while "1" fails to parse and gives False.
    ''' </summary>
    Private Shared Function ParseBoolDefaultFalse(dict As Dictionary(Of String, Object), key As String) As Boolean
        Dim raw As Object = Nothing
        If Not dict.TryGetValue(key, raw) OrElse raw Is Nothing Then Return False
        If TypeOf raw Is Boolean Then Return CBool(raw)
        Dim b As Boolean
        If Boolean.TryParse(raw.ToString(), b) Then Return b
        Return False
    End Function

#End Region

End Class
