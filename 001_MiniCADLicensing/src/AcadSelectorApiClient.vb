' Wraps a server's acadselector HTTP handlers as blocking shared functions that return the
' application's catalog, folder, offer and print models. Every call opens its own HttpClient with
' a 20-second timeout, sends the key in an X-Api-Key header and waits synchronously for the reply.
' Reads go through GetJson, which builds a query string from Auth and turns a 404 into Nothing.
' Writes go through Post, which serializes an anonymous object to JSON. The shared
' JavaScriptSerializer turns responses into dictionaries, and each method maps them key by key
' into typed objects.
Imports System.Globalization
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Web.Script.Serialization
Imports MiniCADLicensing.OfferteRepository
Imports MiniCADLicensing.AsOfferteRepository

''' <summary>
''' Client REST per l'API /api/acadselector/*.ashx. Autentica ogni chiamata
''' tramite un subscriptionKey (Header "X-Api-Key") e accetta tableName + codiceCliente come
''' parametri di contesto.
''' </summary>
Public NotInheritable Class AcadSelectorApiClient

    ''' <summary>
    ''' The private constructor stops instances from being created, so every member is reached
    ''' through the class name.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Shared by all methods. MaxJsonLength is raised to Integer.MaxValue because the default limit
    ''' would reject large responses, such as print articles that carry base64 image data.
    ''' </summary>
    Private Shared ReadOnly Serializer As New JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}

    ''' <summary>
    ''' Each request gets a new client, so the X-Api-Key header added to DefaultRequestHeaders
    ''' belongs to that call only. A request that runs past 20 seconds is cancelled, and the
    ''' cancellation surfaces as an exception.
    ''' </summary>
    Private Shared Function CreateClient() As HttpClient
        Return New HttpClient() With {.Timeout = TimeSpan.FromSeconds(20)}
    End Function

    Private Shared Function BuildUrl(apiBaseUrl As String, relativePath As String) As String
        Return apiBaseUrl.TrimEnd("/"c) & "/" & relativePath.TrimStart("/"c)
    End Function

    ''' <summary>
    ''' Percent-encodes a query value and treats Nothing as empty text. For example, "A&amp;B"
    ''' becomes "A%26B", so the ampersand cannot split the query string.
    ''' </summary>
    Private Shared Function UrlEncode(s As String) As String
        Return Uri.EscapeDataString(If(s, ""))
    End Function

    ''' <summary>
    ''' Blocks on the async calls with GetAwaiter().GetResult(), so the caller sees the original
    ''' exception rather than an AggregateException. A 404 returns Nothing, and callers treat that
    ''' as "not found". Any other non-success status throws InvalidOperationException, with the
    ''' numeric code and the path including its query.
    ''' </summary>
    Private Shared Function GetJson(apiBaseUrl As String, apiKey As String, relativePathWithQuery As String) As String
        Using client = CreateClient()
            client.DefaultRequestHeaders.Add("X-Api-Key", apiKey)
            Dim resp = client.GetAsync(BuildUrl(apiBaseUrl, relativePathWithQuery)).GetAwaiter().GetResult()
            ' The body is read before the status is checked, but it is only returned on success.
            Dim body = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()
            If resp.StatusCode = HttpStatusCode.NotFound Then Return Nothing
            If Not resp.IsSuccessStatusCode Then
                Throw New InvalidOperationException($"Chiamata API fallita ({CInt(resp.StatusCode)}): {relativePathWithQuery}")
            End If
            Return body
        End Using
    End Function

    ''' <summary>
    ''' Serializes body as UTF-8 JSON. The property names of the anonymous objects callers pass
    ''' become the JSON keys exactly as written. Unlike GetJson, a 404 gets no special case here:
    ''' every non-success status throws. The raw response text is returned for the caller to parse.
    ''' </summary>
    Private Shared Function Post(apiBaseUrl As String, apiKey As String, relativePath As String, body As Object) As String
        Using client = CreateClient()
            client.DefaultRequestHeaders.Add("X-Api-Key", apiKey)
            Using content As New StringContent(Serializer.Serialize(body), Encoding.UTF8, "application/json")
                Dim resp = client.PostAsync(BuildUrl(apiBaseUrl, relativePath), content).GetAwaiter().GetResult()
                Dim text = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                If Not resp.IsSuccessStatusCode Then
                    Throw New InvalidOperationException($"Chiamata API fallita ({CInt(resp.StatusCode)}): {relativePath}")
                End If
                Return text
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Builds the context part of every GET query. With a null table name and code "C1", the result
    ''' is "tableName=&amp;codiceCliente=C1". POST calls send the same two values as TableName and
    ''' CodiceCliente inside the JSON body instead.
    ''' </summary>
    Private Shared Function Auth(tableName As String, codiceCliente As String) As String
        Return $"tableName={UrlEncode(tableName)}&codiceCliente={UrlEncode(codiceCliente)}"
    End Function

#Region "Read"

    ''' <summary>
    ''' The response is a JSON array of objects. Deserialize(Of Object()) yields one Dictionary(Of
    ''' String, Object) per element. Each dictionary must hold Idx, Father and Italiano, or the
    ''' indexer throws KeyNotFoundException.
    ''' </summary>
    Public Shared Function GetFamiglie(apiBaseUrl As String, apiKey As String, tableName As String, codiceCliente As String) As List(Of AcadSelectorFamiglia)
        Dim json = GetJson(apiBaseUrl, apiKey, $"api/acadselector/Famiglie.ashx?{Auth(tableName, codiceCliente)}")
        Dim list As New List(Of AcadSelectorFamiglia)
        For Each o As Object In Serializer.Deserialize(Of Object())(json)
            Dim d = CType(o, Dictionary(Of String, Object))
            ' CInt converts whatever numeric type the serializer chose for the JSON number. CStr
            ' of a JSON null gives Nothing.
            list.Add(New AcadSelectorFamiglia With {.Idx = CInt(d("Idx")), .Father = CInt(d("Father")), .Italiano = CStr(d("Italiano"))})
        Next
        Return list
    End Function

    ''' <summary>
    ''' Shared by GetArticoli and GetArticoliByFather, so both endpoints must return the same field
    ''' set. The keys here are spelled Kwatt and Kcal, unlike KWatt and KCal in the detail and print
    ''' responses.
    ''' </summary>
    Private Shared Function ParseArticolo(d As Dictionary(Of String, Object)) As AcadSelectorArticolo
        Return New AcadSelectorArticolo With {
            .Idx = CInt(d("Idx")), .Father = CInt(d("Father")),
            .Modello = CStr(d("Modello")), .DbItaliano = CStr(d("DbItaliano")),
            .Marca = CStr(d("Marca")), .Fornitore = CStr(d("Fornitore")),
            .AcadBlk2D = CStr(d("AcadBlk2D")), .AcadBlk3D = CStr(d("AcadBlk3D")),
            .Immagine = CStr(d("Immagine")), .Dimensioni = CStr(d("Dimensioni")),
            .Kwatt = CStr(d("Kwatt")), .Kcal = CStr(d("Kcal")), .Peso = CStr(d("Peso"))
        }
    End Function

    ''' <summary>
    ''' Returns every catalog article for the context with no filter, each mapped through
    ''' ParseArticolo.
    ''' </summary>
    Public Shared Function GetArticoli(apiBaseUrl As String, apiKey As String, tableName As String, codiceCliente As String) As List(Of AcadSelectorArticolo)
        Dim json = GetJson(apiBaseUrl, apiKey, $"api/acadselector/Articoli.ashx?{Auth(tableName, codiceCliente)}")
        Dim list As New List(Of AcadSelectorArticolo)
        For Each o As Object In Serializer.Deserialize(Of Object())(json)
            list.Add(ParseArticolo(CType(o, Dictionary(Of String, Object))))
        Next
        Return list
    End Function

    ''' <summary>
    ''' father is written into the query as a plain integer. A 404 gives an empty list instead of
    ''' Nothing, so callers can always iterate the result.
    ''' </summary>
    Public Shared Function GetArticoliByFather(apiBaseUrl As String, apiKey As String, tableName As String, codiceCliente As String,
                                                father As Integer) As List(Of AcadSelectorArticolo)
        Dim json = GetJson(apiBaseUrl, apiKey, $"api/acadselector/ArticoliByFather.ashx?{Auth(tableName, codiceCliente)}&father={father}")
        Dim list As New List(Of AcadSelectorArticolo)
        If json Is Nothing Then Return list
        For Each o As Object In Serializer.Deserialize(Of Object())(json)
            list.Add(ParseArticolo(CType(o, Dictionary(Of String, Object))))
        Next
        Return list
    End Function

    ''' <summary>
    ''' A 404 returns Nothing, meaning no article with that model was found. The model text is
    ''' percent-encoded because it can contain characters that are special in a query.
    ''' </summary>
    Public Shared Function GetArticoloByModello(apiBaseUrl As String, apiKey As String, tableName As String, codiceCliente As String, modello As String) As AcadSelectorArticoloDetail
        Dim json = GetJson(apiBaseUrl, apiKey, $"api/acadselector/ArticoloByModello.ashx?{Auth(tableName, codiceCliente)}&modello={UrlEncode(modello)}")
        If json Is Nothing Then Return Nothing
        Dim d = Serializer.Deserialize(Of Dictionary(Of String, Object))(json)
        Dim res As New AcadSelectorArticoloDetail With {
            .Modello = CStr(d("Modello")), .DbItaliano = CStr(d("DbItaliano")),
            .Marca = CStr(d("Marca")), .Fornitore = CStr(d("Fornitore")),
            .AcadBlk2D = CStr(d("AcadBlk2D")), .AcadBlk3D = CStr(d("AcadBlk3D")),
            .Immagine = CStr(d("Immagine")),
            .L01Codice = CStr(d("L01Codice")), .L01Validita = CStr(d("L01Validita")), .L01PrezzoUnit = CStr(d("L01PrezzoUnit")),
            .Dimensioni = CStr(d("Dimensioni")), .Peso = CStr(d("Peso")), .Volume = CStr(d("Volume")),
            .KCal = CStr(d("KCal")), .KWatt = CStr(d("KWatt")),
            .AlimentazioneItaliano = CStr(d("AlimentazioneItaliano")),
            .DimensioniInterneForno = CStr(d("DimensioniInterneForno")),
            .Larghezza = CStr(d("Larghezza")), .Profondita = CStr(d("Profondita")), .Altezza = CStr(d("Altezza"))
        }
        ' Allegati is optional. A missing key or a JSON null leaves res.Allegati as constructed.
        ' Otherwise each attachment entry is stored under its key, and every value is converted
        ' with CStr.
        Dim allVal As Object = Nothing
        If d.TryGetValue("Allegati", allVal) AndAlso allVal IsNot Nothing Then
            For Each kv As KeyValuePair(Of String, Object) In CType(allVal, Dictionary(Of String, Object))
                res.Allegati(kv.Key) = CStr(kv.Value)
            Next
        End If
        Return res
    End Function

    ''' <summary>
    ''' Maps the Parts response into OffertaPart items. It reads only Idx, Father and Nome from each
    ''' element.
    ''' </summary>
    Public Shared Function GetParts(apiBaseUrl As String, apiKey As String, tableName As String, codiceCliente As String) As List(Of OffertaPart)
        Dim json = GetJson(apiBaseUrl, apiKey, $"api/acadselector/Parts.ashx?{Auth(tableName, codiceCliente)}")
        Dim list As New List(Of OffertaPart)
        For Each o As Object In Serializer.Deserialize(Of Object())(json)
            Dim d = CType(o, Dictionary(Of String, Object))
            list.Add(New OffertaPart With {.Idx = CInt(d("Idx")), .Father = CInt(d("Father")), .Nome = CStr(d("Nome"))})
        Next
        Return list
    End Function

#End Region

#Region "Offers & Articles for Editing"

    ''' <summary>
    ''' Father is read with TryGetValue, so a folder whose Father is missing or null gets 0 instead
    ''' of an exception. Idx and Nome are still required.
    ''' </summary>
    Public Shared Function GetFolders(apiBaseUrl As String, apiKey As String, tableName As String, codiceCliente As String) As List(Of OffertaFolder)
        Dim json = GetJson(apiBaseUrl, apiKey, $"api/acadselector/Folders.ashx?{Auth(tableName, codiceCliente)}")
        Dim list As New List(Of OffertaFolder)
        For Each o As Object In Serializer.Deserialize(Of Object())(json)
            Dim d = CType(o, Dictionary(Of String, Object))
            Dim v As Object = Nothing
            Dim father As Integer = If(d.TryGetValue("Father", v) AndAlso v IsNot Nothing, CInt(v), 0)
            list.Add(New OffertaFolder With {.Idx = CInt(d("Idx")), .Father = father, .Nome = CStr(d("Nome"))})
        Next
        Return list
    End Function

    ''' <summary>
    ''' Lists the article rows attached to one offer, identified by offerIdx. Quantita is converted
    ''' to an integer here, while the print and edit models carry quantities as Double.
    ''' </summary>
    Public Shared Function GetArticlesForOffer(apiBaseUrl As String, apiKey As String, tableName As String,
                                                codiceCliente As String, offerIdx As Integer) As List(Of OfferArticleRow)
        Dim json = GetJson(apiBaseUrl, apiKey, $"api/acadselector/ArticlesForOffer.ashx?{Auth(tableName, codiceCliente)}&offerIdx={offerIdx}")
        Dim list As New List(Of OfferArticleRow)
        For Each o As Object In Serializer.Deserialize(Of Object())(json)
            Dim d = CType(o, Dictionary(Of String, Object))
            list.Add(New OfferArticleRow With {
                .ArticoloIdx = CInt(d("ArticoloIdx")),
                .Locale = CStr(d("Locale")),
                .Modello = CStr(d("Modello")),
                .Posizione = CStr(d("Posizione")),
                .Quantita = CInt(d("Quantita")),
                .AcadBlk2D = CStr(d("AcadBlk2D")),
                .AcadBlk3D = CStr(d("AcadBlk3D"))
            })
        Next
        Return list
    End Function

#End Region

#Region "Print render"

    ''' <summary>
    ''' Reads the full print header of one offer. Every listed key must be present.
    ''' </summary>
    Public Shared Function GetOfferHeaderForPrint(apiBaseUrl As String, apiKey As String, tableName As String,
                                                   codiceCliente As String, offerIdx As Integer) As OfferPrintHeader
        Dim json = GetJson(apiBaseUrl, apiKey, $"api/acadselector/OfferHeaderForPrint.ashx?{Auth(tableName, codiceCliente)}&offerIdx={offerIdx}")
        Dim d = Serializer.Deserialize(Of Dictionary(Of String, Object))(json)
        Return New OfferPrintHeader With {
            .Numero = CStr(d("Numero")),
            .Data = DateTime.ParseExact(CStr(d("Data")), "yyyy-MM-dd", CultureInfo.InvariantCulture),
            .RagioneSociale = CStr(d("RagioneSociale")),
            .Indirizzo = CStr(d("Indirizzo")),
            .CAP = CStr(d("CAP")),
            .Localita = CStr(d("Localita")),
            .Provincia = CStr(d("Provincia")),
            .PartitaIVA = CStr(d("PartitaIVA")),
            .Oggetto = CStr(d("Oggetto")),
            .Contatti = CStr(d("Contatti")),
            .CompilataDa = CStr(d("CompilataDa")),
            .Agente = CStr(d("Agente")),
            .Validita = CStr(d("Validita")),
            .OneriFiscali = CStr(d("OneriFiscali")),
            .Imballo = CStr(d("Imballo")),
            .Trasporto = CStr(d("Trasporto")),
            .Consegna = CStr(d("Consegna")),
            .TempoConsegna = CStr(d("TempoConsegna")),
            .PredisposizioneAttacchi = CStr(d("PredisposizioneAttacchi")),
            .Facchinaggio = CStr(d("Facchinaggio")),
            .Installazione = CStr(d("Installazione")),
            .Allacciamento = CStr(d("Allacciamento")),
            .Collaudo = CStr(d("Collaudo")),
            .Garanzia = CStr(d("Garanzia")),
            .Acconto = CStr(d("Acconto")),
            .Pagamento = CStr(d("Pagamento")),
            .Preambolo = CStr(d("Preambolo")),
            .Postambolo = CStr(d("Postambolo")),
            .Note = CStr(d("Note")),
            .Listino = CStr(d("Listino")),
            .Valuta = CStr(d("Valuta")),
            .TassoCambio = CDbl(d("TassoCambio")),
            .Sconto01 = CDbl(d("Sconto01")),
            .Sconto02 = CDbl(d("Sconto02")),
            .Sconto03 = CDbl(d("Sconto03")),
            .CostoTrasporto = CDbl(d("CostoTrasporto")),
            .CostoMontaggio = CDbl(d("CostoMontaggio")),
            .CostoAltro = CDbl(d("CostoAltro"))
        }
    End Function

    ''' <summary>
    ''' Shared by the offer-print and catalog-print calls. Both responses must supply every key
    ''' listed here. Dimensions are converted to Integer, while weight, power, quantity and all
    ''' price fields are converted to Double.
    ''' </summary>
    Private Shared Function ParseOfferPrintArticle(d As Dictionary(Of String, Object)) As OfferPrintArticle
        Dim a As New OfferPrintArticle With {
            .CapIdx = CInt(d("CapIdx")),
            .CapNome = CStr(d("CapNome")),
            .Posizione = CStr(d("Posizione")),
            .Status = CInt(d("Status")),
            .Modello = CStr(d("Modello")),
            .Marca = CStr(d("Marca")),
            .DescBreve = CStr(d("DescBreve")),
            .DescMedia = CStr(d("DescMedia")),
            .DescLunga = CStr(d("DescLunga")),
            .Larghezza = CInt(d("Larghezza")),
            .Profondita = CInt(d("Profondita")),
            .Altezza = CInt(d("Altezza")),
            .Peso = CDbl(d("Peso")),
            .Volume = CDbl(d("Volume")),
            .Alimentazione = CStr(d("Alimentazione")),
            .KWatt = CDbl(d("KWatt")),
            .KCal = CDbl(d("KCal")),
            .Quantita = CDbl(d("Quantita")),
            .Sconto = CDbl(d("Sconto")),
            .L01Codice = CStr(d("L01Codice")),
            .L01PrezzoUnit = CDbl(d("L01PrezzoUnit")),
            .L01PrezzoTot = CDbl(d("L01PrezzoTot")),
            .L02Codice = CStr(d("L02Codice")),
            .L02PrezzoUnit = CDbl(d("L02PrezzoUnit")),
            .L02PrezzoTot = CDbl(d("L02PrezzoTot")),
            .L03Codice = CStr(d("L03Codice")),
            .L03PrezzoUnit = CDbl(d("L03PrezzoUnit")),
            .L03PrezzoTot = CDbl(d("L03PrezzoTot")),
            .PrezzoUnitConLavorazioni = CDbl(d("PrezzoUnitConLavorazioni")),
            .PrezzoTotConLavorazioni = CDbl(d("PrezzoTotConLavorazioni")),
            .ImmagineFileName = CStr(d("ImmagineFileName"))
        }
        ' The image is optional and arrives as base64 text. It is decoded only when present and
        ' not null, and malformed base64 throws FormatException. When it is absent, ImmagineBytes
        ' keeps whatever value the type gives it by default.
        Dim bv As Object = Nothing
        If d.TryGetValue("ImmagineBytes", bv) AndAlso bv IsNot Nothing Then
            a.ImmagineBytes = Convert.FromBase64String(CStr(bv))
        End If
        Return a
    End Function

    ''' <summary>
    ''' Returns the articles of one offer, already shaped for printing and each parsed by
    ''' ParseOfferPrintArticle.
    ''' </summary>
    Public Shared Function GetArticlesForPrintFromOffer(apiBaseUrl As String, apiKey As String, tableName As String,
                                                         codiceCliente As String, offerIdx As Integer) As List(Of OfferPrintArticle)
        Dim json = GetJson(apiBaseUrl, apiKey, $"api/acadselector/ArticlesForPrint.ashx?{Auth(tableName, codiceCliente)}&offerIdx={offerIdx}")
        Dim list As New List(Of OfferPrintArticle)
        For Each o As Object In Serializer.Deserialize(Of Object())(json)
            list.Add(ParseOfferPrintArticle(CType(o, Dictionary(Of String, Object))))
        Next
        Return list
    End Function

    ''' <summary>
    ''' Builds one print article for a catalog model that need not be in any offer. A 404 returns
    ''' Nothing instead of throwing.
    ''' </summary>
    Public Shared Function GetCatalogArticleForPrint(apiBaseUrl As String, apiKey As String, tableName As String,
                                                      codiceCliente As String, modello As String) As OfferPrintArticle
        Dim json = GetJson(apiBaseUrl, apiKey, $"api/acadselector/CatalogArticleForPrint.ashx?{Auth(tableName, codiceCliente)}&modello={UrlEncode(modello)}")
        If json Is Nothing Then Return Nothing
        Return ParseOfferPrintArticle(Serializer.Deserialize(Of Dictionary(Of String, Object))(json))
    End Function

#End Region

#Region "AS Offerte"

    ''' <summary>
    ''' Each element provides only Idx and Display, and both are mapped into an ExtraFolder.
    ''' </summary>
    Public Shared Function GetExtraFolders(apiBaseUrl As String, apiKey As String, tableName As String, codiceCliente As String) As List(Of ExtraFolder)
        Dim json = GetJson(apiBaseUrl, apiKey, $"api/acadselector/ExtraFolders.ashx?{Auth(tableName, codiceCliente)}")
        Dim list As New List(Of ExtraFolder)
        For Each o As Object In Serializer.Deserialize(Of Object())(json)
            Dim d = CType(o, Dictionary(Of String, Object))
            list.Add(New ExtraFolder With {.Idx = CInt(d("Idx")), .Display = CStr(d("Display"))})
        Next
        Return list
    End Function

    ''' <summary>
    ''' The response is an object, and only its Path value is returned. A JSON null Path gives
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetExtraFolderPath(apiBaseUrl As String, apiKey As String, tableName As String, codiceCliente As String, folderIdx As Integer) As String
        Dim json = GetJson(apiBaseUrl, apiKey, $"api/acadselector/ExtraFolderPath.ashx?{Auth(tableName, codiceCliente)}&folderIdx={folderIdx}")
        Return CStr(Serializer.Deserialize(Of Dictionary(Of String, Object))(json)("Path"))
    End Function

    ''' <summary>
    ''' Sends the parent index and the name, then returns the Idx the server reports in its reply,
    ''' read as an integer.
    ''' </summary>
    Public Shared Function CreateExtraFolder(apiBaseUrl As String, apiKey As String, tableName As String, codiceCliente As String,
                                              father As Integer, nome As String) As Integer
        Dim json = Post(apiBaseUrl, apiKey, "api/acadselector/CreateExtraFolder.ashx", New With {.TableName = tableName, .CodiceCliente = codiceCliente, .Father = father, .Nome = nome})
        Return CInt(Serializer.Deserialize(Of Dictionary(Of String, Object))(json)("Idx"))
    End Function

    ''' <summary>
    ''' Sends the new name for the family entry with the given idx. The response body is ignored,
    ''' and only a failure status raises an error.
    ''' </summary>
    Public Shared Sub EditFamiglia(apiBaseUrl As String, apiKey As String, tableName As String, codiceCliente As String, idx As Integer, nome As String)
        Post(apiBaseUrl, apiKey, "api/acadselector/EditFamiglia.ashx", New With {.TableName = tableName, .CodiceCliente = codiceCliente, .Idx = idx, .Nome = nome})
    End Sub

    ''' <summary>
    ''' ToArray turns the sequence into an array so it serializes as a JSON array. An empty sequence
    ''' sends an empty array. Passing Nothing throws ArgumentNullException before any request is
    ''' made.
    ''' </summary>
    Public Shared Sub RemoveFamiglie(apiBaseUrl As String, apiKey As String, tableName As String, codiceCliente As String, ids As IEnumerable(Of Integer))
        Post(apiBaseUrl, apiKey, "api/acadselector/RemoveFamiglie.ashx", New With {.TableName = tableName, .CodiceCliente = codiceCliente, .Ids = ids.ToArray()})
    End Sub

    ''' <summary>
    ''' Returns the Idx the server reports for the new article.
    ''' </summary>
    Public Shared Function InsertExtraArticolo(apiBaseUrl As String, apiKey As String, tableName As String, codiceCliente As String,
                                                father As Integer, modello As String, sourceIdx As Integer, acadBlk2D As String,
                                                extra As ExtraArticoloData) As Integer
        ' When extra is Nothing, the payload carries Extra as JSON null. Otherwise only the twelve
        ' listed fields are copied into a plain object for serialization.
        Dim extraObj As Object = Nothing
        If extra IsNot Nothing Then
            extraObj = New With {
                .DbItaliano = extra.DbItaliano, .Marca = extra.Marca, .Fornitore = extra.Fornitore,
                .Immagine = extra.Immagine, .Alimentazione = extra.Alimentazione, .Peso = extra.Peso,
                .KCal = extra.KCal, .KWatt = extra.KWatt, .Larghezza = extra.Larghezza,
                .Profondita = extra.Profondita, .Altezza = extra.Altezza, .Listino = extra.Listino
            }
        End If
        Dim json = Post(apiBaseUrl, apiKey, "api/acadselector/InsertExtraArticolo.ashx",
                        New With {.TableName = tableName, .CodiceCliente = codiceCliente, .Father = father,
                                  .Modello = modello, .SourceIdx = sourceIdx, .AcadBlk2D = If(acadBlk2D, ""),
                                  .Extra = extraObj})
        Return CInt(Serializer.Deserialize(Of Dictionary(Of String, Object))(json)("Idx"))
    End Function

    ''' <summary>
    ''' Creates an offer under parentFather from a list of chapters and returns the server's counts.
    ''' capitoli and each chapter's Articoli must not be Nothing, because Select is called on them
    ''' directly.
    ''' </summary>
    Public Shared Function CreateOfferta(apiBaseUrl As String, apiKey As String, tableName As String, codiceCliente As String,
                                           parentFather As Integer, offerName As String,
                                           capitoli As List(Of CreateOffertaCapitolo),
                                           Optional header As OfferHeaderInfo = Nothing) As CreateOffertaResult
        ' Projects each chapter into a name plus an array of {LookupModello, Posizione, Count}.
        ' The ToArray calls run the projections now, so the serializer receives arrays instead of
        ' lazy queries.
        Dim payload As Object = capitoli.Select(Function(c) New With {
            .Nome = c.Nome,
            .Articoli = c.Articoli.Select(Function(a) New With {.LookupModello = a.LookupModello, .Posizione = a.Posizione, .Count = a.Count}).ToArray()
        }).ToArray()
        ' When no header is given, an empty OfferHeaderInfo stands in. The Header object is
        ' therefore always sent, holding whatever defaults that type has.
        Dim h = If(header, New OfferHeaderInfo())
        Dim headerObj As Object = New With {
            .RagioneSociale = h.RagioneSociale, .Indirizzo = h.Indirizzo, .CAP = h.CAP,
            .Localita = h.Localita, .Provincia = h.Provincia, .Nazione = h.Nazione,
            .Tel1 = h.Tel1, .Tel2 = h.Tel2, .Email = h.Email, .PartitaIVA = h.PartitaIVA,
            .CodiceFiscale = h.CodiceFiscale, .Listino = h.Listino, .Descrizione = h.Descrizione
        }
        Dim json = Post(apiBaseUrl, apiKey, "api/acadselector/CreateOfferta.ashx",
                        New With {.TableName = tableName, .CodiceCliente = codiceCliente,
                                  .ParentFather = parentFather, .OfferName = offerName,
                                  .Capitoli = payload, .Header = headerObj})
        Dim d = Serializer.Deserialize(Of Dictionary(Of String, Object))(json)
        ' The result reports the new offer's index and the server's counts of chapters, articles
        ' and out-of-catalog articles. All four keys are required.
        Return New CreateOffertaResult With {
            .OfferIdx = CInt(d("OfferIdx")),
            .NCapitoli = CInt(d("NCapitoli")),
            .NArticoli = CInt(d("NArticoli")),
            .NFuoriCatalogo = CInt(d("NFuoriCatalogo"))
        }
    End Function

    ''' <summary>
    ''' Sends label together with the target article index. The response body is ignored, and only a
    ''' failure status raises an error.
    ''' </summary>
    Public Shared Sub AppendPosizione(apiBaseUrl As String, apiKey As String, tableName As String, codiceCliente As String, articoloIdx As Integer, label As String)
        Post(apiBaseUrl, apiKey, "api/acadselector/AppendPosizione.ashx", New With {.TableName = tableName, .CodiceCliente = codiceCliente, .ArticoloIdx = articoloIdx, .Label = label})
    End Sub

#End Region

#Region "Offer Edit / Article Row Edit"

    ''' <summary>
    ''' Chapters and Articles are nested JSON arrays. Inside a Dictionary(Of String, Object),
    ''' JavaScriptSerializer materializes them as ArrayList, which is why they are cast that way.
    ''' res.Chapters and res.Articles are filled by Add, so they must already exist on a new
    ''' OfferForEditResult.
    ''' </summary>
    Public Shared Function GetOfferForEdit(apiBaseUrl As String, apiKey As String, tableName As String, codiceCliente As String, offerIdx As Integer) As OfferForEditResult
        Dim json = GetJson(apiBaseUrl, apiKey, $"api/acadselector/GetOfferForEdit.ashx?{Auth(tableName, codiceCliente)}&offerIdx={offerIdx}")
        Dim d = Serializer.Deserialize(Of Dictionary(Of String, Object))(json)
        Dim res As New OfferForEditResult With {.Father = CInt(d("Father"))}
        For Each o As Object In CType(d("Chapters"), ArrayList)
            Dim cd = CType(o, Dictionary(Of String, Object))
            res.Chapters.Add(New OfferChapterEditRow With {
                .ChapterIdx = CInt(cd("ChapterIdx")),
                .Nome = CStr(cd("Nome")),
                .Sequenza = CInt(cd("Sequenza"))
            })
        Next
        ' Each article row names its chapter through ChapterIdx and its order within the offer
        ' through Sequenza. Price and quantity are converted to Double.
        For Each o As Object In CType(d("Articles"), ArrayList)
            Dim ad0 = CType(o, Dictionary(Of String, Object))
            res.Articles.Add(New OfferArticleEditRow With {
                .ArticoloIdx = CInt(ad0("ArticoloIdx")),
                .ChapterIdx = CInt(ad0("ChapterIdx")),
                .Sequenza = CInt(ad0("Sequenza")),
                .Posizione = CStr(ad0("Posizione")),
                .Modello = CStr(ad0("Modello")),
                .Descrizione = CStr(ad0("Descrizione")),
                .PrezzoUnitario = CDbl(ad0("PrezzoUnitario")),
                .Quantita = CDbl(ad0("Quantita"))
            })
        Next
        Return res
    End Function

    ''' <summary>
    ''' forceInsertAll and applyDeletes are passed to the server untouched. deletes and rows must
    ''' not be Nothing, since both are projected with Select.
    ''' </summary>
    Public Shared Function SaveOfferEdit(apiBaseUrl As String, apiKey As String, tableName As String, codiceCliente As String,
                                         targetOfferIdx As Integer, forceInsertAll As Boolean, applyDeletes As Boolean,
                                         deletes As List(Of SaveOfferEditDelete),
                                         rows As List(Of SaveOfferEditRow)) As List(Of SaveOfferEditRowResult)
        ' Each delete carries only Kind and Idx. Each row carries its chapter and article indexes
        ' together with the editable text, price and quantity.
        Dim delObj As Object = deletes.Select(Function(x) New With {.Kind = x.Kind, .Idx = x.Idx}).ToArray()
        Dim rowsObj As Object = rows.Select(Function(r) New With {.Kind = r.Kind, .ChapterIdx = r.ChapterIdx, .ArticoloIdx = r.ArticoloIdx,
                                                                  .Posizione = r.Posizione, .Modello = r.Modello, .Descrizione = r.Descrizione,
                                                                  .PrezzoUnitario = r.PrezzoUnitario, .Quantita = r.Quantita}).ToArray()
        Dim json = Post(apiBaseUrl, apiKey, "api/acadselector/SaveOfferEdit.ashx",
                        New With {.TableName = tableName, .CodiceCliente = codiceCliente,
                                  .TargetOfferIdx = targetOfferIdx, .ForceInsertAll = forceInsertAll,
                                  .ApplyDeletes = applyDeletes, .Deletes = delObj, .Rows = rowsObj})
        Dim d = Serializer.Deserialize(Of Dictionary(Of String, Object))(json)
        Dim list As New List(Of SaveOfferEditRowResult)
        ' The reply's Rows array comes back as an ArrayList. Each entry is reduced to the
        ' ChapterIdx and ArticoloIdx the server reports, in the order the server lists them.
        For Each o As Object In CType(d("Rows"), ArrayList)
            Dim rd = CType(o, Dictionary(Of String, Object))
            list.Add(New SaveOfferEditRowResult With {.ChapterIdx = CInt(rd("ChapterIdx")), .ArticoloIdx = CInt(rd("ArticoloIdx"))})
        Next
        Return list
    End Function

    ''' <summary>
    ''' A 404 returns Nothing. Otherwise the fixed numeric fields are mapped first, and then the
    ''' free-form Fields dictionary is copied.
    ''' </summary>
    Public Shared Function GetArticleFullRow(apiBaseUrl As String, apiKey As String, tableName As String, codiceCliente As String, articoloIdx As Integer) As OfferArticleFullRow
        Dim json = GetJson(apiBaseUrl, apiKey, $"api/acadselector/ArticleFullRow.ashx?{Auth(tableName, codiceCliente)}&articoloIdx={articoloIdx}")
        If json Is Nothing Then Return Nothing
        Dim d = Serializer.Deserialize(Of Dictionary(Of String, Object))(json)
        Dim p As New OfferArticleFullRow With {
            .ArticoloIdx = CInt(d("ArticoloIdx")),
            .Status = CInt(d("Status")),
            .Larghezza = CInt(d("Larghezza")),
            .Profondita = CInt(d("Profondita")),
            .Altezza = CInt(d("Altezza")),
            .Peso = CDbl(d("Peso")),
            .Volume = CDbl(d("Volume")),
            .KCal = CDbl(d("KCal")),
            .KWatt = CDbl(d("KWatt")),
            .Sequenza = CInt(d("Sequenza")),
            .ArticoloUfficiale = CBool(d("ArticoloUfficiale")),
            .SubTotale = CDbl(d("SubTotale"))
        }
        ' Fields must be present as a JSON object. Each value is converted with CStr, and a JSON
        ' null becomes "" rather than Nothing, so callers can read any field as text without a
        ' null check.
        For Each kv As KeyValuePair(Of String, Object) In CType(d("Fields"), Dictionary(Of String, Object))
            p.Fields(kv.Key) = If(kv.Value Is Nothing, "", CStr(kv.Value))
        Next
        Return p
    End Function

    ''' <summary>
    ''' Sends the editable numeric values and the Fields dictionary back under ArticoloIdx. Fields
    ''' is serialized as a JSON object keyed by field name.
    ''' </summary>
    Public Shared Sub SaveArticleFullRow(apiBaseUrl As String, apiKey As String, tableName As String, codiceCliente As String, row As OfferArticleFullRow)
        Post(apiBaseUrl, apiKey, "api/acadselector/ArticleFullRowSave.ashx",
             New With {.TableName = tableName, .CodiceCliente = codiceCliente,
                       .ArticoloIdx = row.ArticoloIdx, .Larghezza = row.Larghezza,
                       .Profondita = row.Profondita, .Altezza = row.Altezza,
                       .Peso = row.Peso, .Volume = row.Volume, .KCal = row.KCal, .KWatt = row.KWatt,
                       .Sequenza = row.Sequenza, .ArticoloUfficiale = row.ArticoloUfficiale,
                       .SubTotale = row.SubTotale, .Fields = row.Fields})
    End Sub

    ''' <summary>
    ''' Removes the article with the given index. The response body is ignored, so success is
    ''' signalled only by the absence of an exception.
    ''' </summary>
    Public Shared Sub RemoveArticolo(apiBaseUrl As String, apiKey As String, tableName As String, codiceCliente As String, articoloIdx As Integer)
        Post(apiBaseUrl, apiKey, "api/acadselector/ArticleRemove.ashx", New With {.TableName = tableName, .CodiceCliente = codiceCliente, .ArticoloIdx = articoloIdx})
    End Sub

#End Region

End Class
