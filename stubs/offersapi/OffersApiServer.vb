' Stand-in for the offers web API (api/acadselector/*.ashx), the maker's server that
' MiniCADLicensing.AcadSelectorApiClient calls when an offers profile uses the web API. It answers
' on 127.0.0.1 exactly the routes the client calls, with the JSON it reads back, and refuses (401)
' a call whose X-Api-Key is not the key given on its command line. The work is done on the offers
' database through the library's own OfferteRepository and AsOfferteRepository (and, for the
' catalog lists, the program's own catalog queries), so the API mode and the SQL mode share one
' database. tableName and codiceCliente are not used: the database is the one given here.
' usage: OffersApiServer <port> <api key> "<AS Offerte connection string>"
Imports System.Collections.Specialized
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Text
Imports System.Web.Script.Serialization
Imports MiniCADLicensing

''' <summary>
''' Serves one request at a time in a single loop. For each request it compares the X-Api-Key header
''' first, parses a POST body into a name/value map, and lets Answer pick the route by the last
''' segment of the URL path. Answer opens a new SqlConnection for each request on the connection
''' string that Main stores before it starts listening. Reads return rows from Query, or repository
''' results turned into maps by Fields, while the routes that write several rows go through Write
''' inside one transaction, committed before the answer is sent and rolled back on dispose if Write
''' throws. Every answer is serialized as JSON: Nothing from Answer becomes 404, an exception while
''' answering becomes 500 with its message as the body, and write routes with no result of their own
''' answer an empty object.
''' </summary>
Module OffersApiServer

    Private ReadOnly Json As New JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}
    Private _connectionString As String

    ' The catalog columns of the program's own catalog lists (AsOfferteSelectorForm).
    Private Const ArticoloColumns As String =
        "SELECT Idx, COALESCE(Father, 0) AS Father, COALESCE(Modello, '') AS Modello, COALESCE(db_Italiano, '') AS DbItaliano, " &
        "COALESCE(Marca, '') AS Marca, COALESCE(Fornitore, '') AS Fornitore, COALESCE(AcadBlk2D, '') AS AcadBlk2D, " &
        "COALESCE(AcadBlk3D, '') AS AcadBlk3D, COALESCE(Immagine, '') AS Immagine, " &
        "COALESCE(CAST(Dimensioni AS nvarchar(50)), '') AS Dimensioni, COALESCE(CAST(Kwatt AS nvarchar(20)), '') AS Kwatt, " &
        "COALESCE(CAST(Kcal AS nvarchar(20)), '') AS Kcal, COALESCE(CAST(Peso AS nvarchar(20)), '') AS Peso FROM Articoli "

    Sub Main(args As String())
        Dim port = CInt(args(0))
        Dim key = args(1)
        _connectionString = args(2)
        Using listener As New HttpListener()
            listener.Prefixes.Add($"http://127.0.0.1:{port}/")
            listener.Start()
            Console.WriteLine($"offers API on http://127.0.0.1:{port}/")
            While True
                Dim ctx = listener.GetContext()
                Dim status = 200
                Dim result As Object
                Try
                    If ctx.Request.Headers("X-Api-Key") <> key Then
                        status = 401
                        result = "invalid API key"
                    Else
                        Dim body As Dictionary(Of String, Object) = Nothing
                        If ctx.Request.HttpMethod = "POST" Then
                            Using r As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                                body = Json.Deserialize(Of Dictionary(Of String, Object))(r.ReadToEnd())
                            End Using
                        End If
                        result = Answer(Path.GetFileName(ctx.Request.Url.AbsolutePath), ctx.Request.QueryString, body)
                        If result Is Nothing Then status = 404 : result = "not found"
                    End If
                Catch ex As Exception
                    status = 500
                    result = ex.Message
                End Try
                Dim bytes = Encoding.UTF8.GetBytes(Json.Serialize(result))
                ctx.Response.StatusCode = status
                ctx.Response.ContentType = "application/json; charset=utf-8"
                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                ctx.Response.Close()
            End While
        End Using
    End Sub

    ''' <summary>The answer to one route; Nothing is 404.</summary>
    Private Function Answer(route As String, q As NameValueCollection, body As Dictionary(Of String, Object)) As Object
        Using conn As New SqlConnection(_connectionString)
            conn.Open()
            Select Case route
                Case "Famiglie.ashx"
                    Return Query(conn, "SELECT Idx, COALESCE(Father, 0) AS Father, COALESCE(Italiano, '') AS Italiano FROM Famiglie ORDER BY Italiano")
                Case "Articoli.ashx"
                    Return Query(conn, ArticoloColumns & "WHERE COALESCE(AcadBlk2D, '') <> '' ORDER BY Sequenza, Modello")
                Case "ArticoliByFather.ashx"
                    Return Query(conn, ArticoloColumns & "WHERE Father = @p0 ORDER BY Sequenza, Modello", CInt(q("father")))
                Case "ArticoloByModello.ashx"
                    Return CatalogArticle(conn, q("modello"))
                Case "Parts.ashx" : Return OfferteRepository.GetParts(conn)
                Case "Folders.ashx" : Return OfferteRepository.GetFolders(conn)
                Case "ArticlesForOffer.ashx" : Return OfferteRepository.GetArticlesForOffer(conn, CInt(q("offerIdx")))
                Case "OfferHeaderForPrint.ashx" : Return Fields(OfferteRepository.GetOfferHeaderForPrint(conn, CInt(q("offerIdx"))))
                Case "ArticlesForPrint.ashx" : Return OfferteRepository.GetArticlesForPrintFromOffer(conn, CInt(q("offerIdx"))).Select(AddressOf Fields).ToList()
                Case "CatalogArticleForPrint.ashx" : Return Fields(OfferteRepository.GetCatalogArticleForPrint(conn, q("modello")))
                Case "ExtraFolders.ashx" : Return AsOfferteRepository.GetExtraFolders(conn)
                Case "ExtraFolderPath.ashx" : Return New With {.Path = AsOfferteRepository.GetExtraFolderPath(conn, CInt(q("folderIdx")))}
                Case "CreateExtraFolder.ashx" : Return New With {.Idx = AsOfferteRepository.InsertFamiglia(conn, CInt(body("Father")), CStr(body("Nome")))}
                Case "EditFamiglia.ashx" : AsOfferteRepository.UpdateFamigliaNome(conn, CInt(body("Idx")), CStr(body("Nome")))
                Case "RemoveFamiglie.ashx" : AsOfferteRepository.DeleteFamiglie(conn, CType(body("Ids"), ArrayList).Cast(Of Object)().Select(Function(i) CInt(i)).ToList())
                Case "InsertExtraArticolo.ashx"
                    Dim extra = If(body("Extra") Is Nothing, Nothing, Json.ConvertToType(Of AsOfferteRepository.ExtraArticoloData)(body("Extra")))
                    Return New With {.Idx = AsOfferteRepository.InsertArticolo(conn, CInt(body("Father")), CStr(body("Modello")), CInt(body("SourceIdx")), CStr(body("AcadBlk2D")), extra)}
                Case "GetOfferForEdit.ashx"
                    Dim offer = CInt(q("offerIdx"))
                    Return New With {.Father = OfferteRepository.GetOfferFather(conn, offer), .Chapters = OfferteRepository.GetChaptersForOffer(conn, offer),
                                     .Articles = OfferteRepository.GetArticlesForOfferEdit(conn, offer)}
                Case "ArticleFullRow.ashx" : Return OfferteRepository.GetArticleFullRow(conn, CInt(q("articoloIdx")))
                Case "CreateOfferta.ashx", "AppendPosizione.ashx", "SaveOfferEdit.ashx", "ArticleFullRowSave.ashx", "ArticleRemove.ashx"
                    Using tx = conn.BeginTransaction()
                        Dim done = Write(conn, tx, route, body)
                        tx.Commit()
                        Return done
                    End Using
                Case Else
                    Return Nothing
            End Select
            Return New Dictionary(Of String, Object)()
        End Using
    End Function

    ''' <summary>The routes that write several rows, each in one transaction.</summary>
    Private Function Write(conn As SqlConnection, tx As SqlTransaction, route As String, body As Dictionary(Of String, Object)) As Object
        Select Case route
            Case "CreateOfferta.ashx"
                ' As the program's own SQL mode (CreaOffertaCommand): chapters and articles share
                ' one running order; an article not in the catalog is counted apart.
                Dim header = Json.ConvertToType(Of OfferteRepository.OfferHeaderInfo)(body("Header"))
                Dim offer = OfferteRepository.InsertOffer(conn, tx, CInt(body("ParentFather")), CStr(body("OfferName")), header)
                Dim order = 0, chapters = 0, articles = 0, notInCatalog = 0
                For Each c As Dictionary(Of String, Object) In CType(body("Capitoli"), ArrayList)
                    Dim chapter = OfferteRepository.InsertChapter(conn, tx, offer, CStr(c("Nome")), order)
                    order += 1
                    For Each a As Dictionary(Of String, Object) In CType(c("Articoli"), ArrayList)
                        Dim idx As Integer
                        If Not OfferteRepository.InsertArticolo(conn, tx, chapter, order, CStr(a("Posizione")), CStr(a("LookupModello")), CStr(a("LookupModello")), CInt(a("Count")), idx) Then notInCatalog += 1
                        articles += 1
                        order += 1
                    Next
                    chapters += 1
                Next
                Return New With {.OfferIdx = offer, .NCapitoli = chapters, .NArticoli = articles, .NFuoriCatalogo = notInCatalog}
            Case "AppendPosizione.ashx"
                OfferteRepository.AppendPosizione(conn, tx, CInt(body("ArticoloIdx")), CStr(body("Label")))
            Case "SaveOfferEdit.ashx"
                Return New With {.Rows = SaveOfferEdit(conn, tx, body)}
            Case "ArticleFullRowSave.ashx"
                OfferteRepository.UpdateArticleFullRow(conn, tx, Json.ConvertToType(Of OfferteRepository.OfferArticleFullRow)(body))
            Case "ArticleRemove.ashx"
                OfferteRepository.DeleteArticolo(conn, tx, CInt(body("ArticoloIdx")))
        End Select
        Return New Dictionary(Of String, Object)()
    End Function

    ''' <summary>
    ''' As the offers manager's own save (SaveTabToDb): deletes first, then the rows in grid order,
    ''' each article under the chapter row before it; one {ChapterIdx, ArticoloIdx} per row.
    ''' </summary>
    Private Function SaveOfferEdit(conn As SqlConnection, tx As SqlTransaction, body As Dictionary(Of String, Object)) As List(Of Object)
        Dim target = CInt(body("TargetOfferIdx"))
        Dim forceInsertAll = CBool(body("ForceInsertAll"))
        If CBool(body("ApplyDeletes")) Then
            For Each d As Dictionary(Of String, Object) In CType(body("Deletes"), ArrayList)
                If CStr(d("Kind")) = "Article" Then OfferteRepository.DeleteArticolo(conn, tx, CInt(d("Idx"))) Else OfferteRepository.DeleteChapter(conn, tx, CInt(d("Idx")))
            Next
        End If
        Dim results As New List(Of Object)
        Dim order = 0, chapter = 0
        For Each r As Dictionary(Of String, Object) In CType(body("Rows"), ArrayList)
            Dim article = CInt(r("ArticoloIdx"))
            If CStr(r("Kind")) = "Chapter" Then
                chapter = CInt(r("ChapterIdx"))
                If forceInsertAll OrElse chapter <= 0 Then
                    chapter = OfferteRepository.InsertChapter(conn, tx, target, CStr(r("Posizione")), order)
                Else
                    OfferteRepository.UpdateChapterRow(conn, tx, chapter, CStr(r("Posizione")), order)
                End If
            ElseIf forceInsertAll OrElse article <= 0 Then
                OfferteRepository.InsertArticolo(conn, tx, chapter, order, CStr(r("Posizione")), CStr(r("Modello")), CStr(r("Modello")),
                                                 CInt(Math.Max(1, Math.Round(CDbl(r("Quantita"))))), article)
                OfferteRepository.UpdateArticleFields(conn, tx, article, CStr(r("Posizione")), CStr(r("Modello")), CStr(r("Descrizione")),
                                                      CDbl(r("PrezzoUnitario")), CDbl(r("Quantita")))
            Else
                OfferteRepository.UpdateArticleRow(conn, tx, article, chapter, order, CStr(r("Posizione")), CStr(r("Modello")), CStr(r("Descrizione")),
                                                   CDbl(r("PrezzoUnitario")), CDbl(r("Quantita")))
            End If
            results.Add(New With {.ChapterIdx = chapter, .ArticoloIdx = article})
            order += 1
        Next
        Return results
    End Function

    ''' <summary>The catalog article of a model with the detail fields the client reads; Nothing when there is none.</summary>
    Private Function CatalogArticle(conn As SqlConnection, modello As String) As Object
        Dim row = Query(conn, "SELECT TOP 1 * FROM Articoli WHERE Modello = @p0", modello).FirstOrDefault()
        If row Is Nothing Then Return Nothing
        Dim text = Function(column As String) If(row.ContainsKey(column) AndAlso row(column) IsNot Nothing, Convert.ToString(row(column), CultureInfo.InvariantCulture), "")
        Dim detail As New Dictionary(Of String, Object)
        For Each pair In {"Modello", "DbItaliano=db_Italiano", "Marca", "Fornitore", "AcadBlk2D", "AcadBlk3D", "Immagine", "L01Codice=L01_Codice",
                          "L01Validita=L01_Validità", "L01PrezzoUnit=L01_PrezzoUnit", "Dimensioni", "Peso", "Volume", "KCal", "KWatt",
                          "AlimentazioneItaliano=Alimentazione_Italiano", "DimensioniInterneForno", "Larghezza", "Profondita=Profondità", "Altezza"}
            Dim parts = pair.Split("="c)
            detail(parts(0)) = text(parts.Last())
        Next
        Return detail
    End Function

    ''' <summary>The rows of a query as name/value maps (DBNull as null); @p0, @p1... are the arguments.</summary>
    Private Function Query(conn As SqlConnection, sql As String, ParamArray args As Object()) As List(Of Dictionary(Of String, Object))
        Dim rows As New List(Of Dictionary(Of String, Object))
        Using cmd As New SqlCommand(sql, conn)
            For i = 0 To args.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(args(i), DBNull.Value))
            Next
            Using r = cmd.ExecuteReader()
                While r.Read()
                    Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    For c = 0 To r.FieldCount - 1
                        row(r.GetName(c)) = If(r.IsDBNull(c), Nothing, r.GetValue(c))
                    Next
                    rows.Add(row)
                End While
            End Using
        End Using
        Return rows
    End Function

    ''' <summary>An object's public properties as JSON fields: dates as yyyy-MM-dd, bytes as Base64; Nothing stays Nothing.</summary>
    Private Function Fields(o As Object) As Dictionary(Of String, Object)
        If o Is Nothing Then Return Nothing
        Dim d As New Dictionary(Of String, Object)
        For Each p In o.GetType().GetProperties().Where(Function(x) x.GetIndexParameters().Length = 0)
            Dim v = p.GetValue(o)
            If TypeOf v Is Date Then v = CDate(v).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            If TypeOf v Is Byte() Then v = Convert.ToBase64String(DirectCast(v, Byte()))
            d(p.Name) = v
        Next
        Return d
    End Function
End Module
