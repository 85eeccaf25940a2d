Imports System.Data.SqlClient
Imports System.IO
Imports DevExpress.XtraReports.UI
Imports MiniCAD.Drawing
Imports MiniCAD.Forms
Imports MiniCAD.Licensing
Imports MiniCADLicensing

Namespace MiniCAD.Commands

    ''' <summary>
    ''' Stampa Offerta: collects the offer header and its articles, from the database (the offer
    ''' linked to the drawing, or one picked by the user) or from the drawing's article blocks
    ''' priced from the catalog, and shows them in the offer report (ReportPath).
    ''' </summary>
    Public Module OffertaReportPrinter

        ''' <summary>
        ''' Used when AppSettings.OffertaReportFileName is blank or whitespace.
        ''' </summary>
        Private Const DefaultReportFileName As String = "Offerta.repx"

        ''' <summary>The offer report: AppSettings.OffertaReportFileName, in the folder where the report designer saves reports.</summary>
        Public ReadOnly Property ReportPath As String
            Get
                Dim name = If(String.IsNullOrWhiteSpace(AppSettings.OffertaReportFileName), DefaultReportFileName, AppSettings.OffertaReportFileName)
                Return Path.Combine(ReportDesigner.CustomReportsFolder, name)
            End Get
        End Property

        ''' <summary>
        ''' The offer linked to the drawing's file is used when TryLoad finds one. With no canvas or
        ''' no link, the user picks one instead, and Cancel or an index of 0 or less ends without a
        ''' report. offerName is filled but not used.
        ''' </summary>
        Public Sub PrintFromDatabase(owner As IWin32Window, canvas As DrawingCanvas)
            Dim offerIdx As Integer
            Dim offerName As String = ""
            If canvas Is Nothing OrElse Not OffertaLink.TryLoad(canvas.Document.FileName, offerIdx, offerName) Then
                Using picker As New OffertaLinkPickerDialog()
                    If picker.ShowDialog(owner) <> DialogResult.OK OrElse picker.SelectedOfferIdx <= 0 Then Return
                    offerIdx = picker.SelectedOfferIdx
                End Using
            End If
            ' Collection runs inside ShowReport, so database or API errors become a message box,
            ' not an exception.
            ShowReport(owner, Function() CollectFromDatabase(offerIdx))
        End Sub

        Public Sub PrintFromDrawing(owner As IWin32Window, canvas As DrawingCanvas)
            ' canvas is not checked here; CollectFromDrawing reads it directly.
            ShowReport(owner, Function() CollectFromDrawing(canvas))
        End Sub

        ''' <summary>
        ''' Runs collect under a wait cursor and shows any exception as an error box. It stops with
        ''' an information box when no article rows exist; otherwise it loads the layout and opens
        ''' the preview.
        ''' </summary>
        Private Sub ShowReport(owner As IWin32Window, collect As Func(Of DataSet))
            Dim data As DataSet
            Try
                Cursor.Current = Cursors.WaitCursor
                data = collect()
            Catch ex As Exception
                MessageBox.Show(owner, Localization.Loc.T("OffertaReportPrinter_Msg_Error", ex.Message), Localization.Loc.T("OffertaReportPrinter_Title"),
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            Finally
                ' Runs on success and failure alike, so the cursor never stays busy.
                Cursor.Current = Cursors.Default
            End Try
            ' data is reached only when collect returned, because the Catch returns first.
            If data.Tables("Articoli").Rows.Count = 0 Then
                MessageBox.Show(owner, Localization.Loc.T("OffertaReportPrinter_Msg_NoArticles"), Localization.Loc.T("OffertaReportPrinter_Title"),
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            ' When the layout file is missing, an empty report with a single detail band still
            ' previews the data.
            Dim report = If(File.Exists(ReportPath), XtraReport.FromFile(ReportPath, True), New XtraReport())
            If report.Bands.Count = 0 Then report.Bands.Add(New DetailBand())
            ' BuildData always puts exactly one row in "Offerta".
            Dim hdr = data.Tables("Offerta").Rows(0)
            report.DisplayName = Localization.Loc.T("OffertaReportPrinter_ReportName", hdr("Numero"), hdr("RagioneSociale"))
            report.DataSource = data
            ' Detail rows come from "Articoli". Header and banner fields stay reachable through
            ' the "Offerta" table of the same DataSet.
            report.DataMember = "Articoli"
            Using tool As New ReportPrintTool(report)
                tool.ShowPreviewDialog()
            End Using
        End Sub

        ''' <summary>Header and articles of offer <paramref name="offerIdx"/>, through the API or SQL as the active profile says.</summary>
        Friend Function CollectFromDatabase(offerIdx As Integer) As DataSet
            Dim header As OfferteRepository.OfferPrintHeader
            Dim articles As List(Of OfferteRepository.OfferPrintArticle)
            ' In API mode, calls are authenticated with the current licence's key, table and
            ' customer code. Otherwise one SQL connection serves both queries.
            If AppSettings.AsOfferteUsesApi Then
                Dim lic = LicenseGate.CurrentLicense
                header = AcadSelectorApiClient.GetOfferHeaderForPrint(AppSettings.AsOfferteApiBaseUrl, lic.ApiKey, lic.TableName, lic.CodiceCliente, offerIdx)
                articles = AcadSelectorApiClient.GetArticlesForPrintFromOffer(AppSettings.AsOfferteApiBaseUrl, lic.ApiKey, lic.TableName, lic.CodiceCliente, offerIdx)
            Else
                Using conn As New SqlConnection(AppSettings.AsOfferteConnectionString)
                    conn.Open()
                    header = OfferteRepository.GetOfferHeaderForPrint(conn, offerIdx)
                    articles = OfferteRepository.GetArticlesForPrintFromOffer(conn, offerIdx)
                End Using
            End If
            Return BuildData(header, articles)
        End Function

        ''' <summary>
        ''' The drawing's article blocks, grouped by room and model as Crea Offerta groups them
        ''' (CreaOffertaCommand.CollectArticoli), each priced from the catalog; a model missing from
        ''' the catalog is listed with its name only.
        ''' </summary>
        Friend Function CollectFromDrawing(canvas As DrawingCanvas) As DataSet
            ' order keeps room keys in first-seen order. chapters ignores case, so "Cucina" and
            ' "CUCINA" share a chapter.
            Dim order As New List(Of String)()
            Dim chapters As New Dictionary(Of String, CreaOffertaCommand.CapitoloAgg)(StringComparer.OrdinalIgnoreCase)
            ' Call New runs the method on a throwaway instance. The method fills order and
            ' chapters.
            Call New CreaOffertaCommand(canvas).CollectArticoli(order, chapters)
            Dim articles As New List(Of OfferteRepository.OfferPrintArticle)()
            Dim lic = LicenseGate.CurrentLicense
            ' In API mode the connection is Nothing. Using accepts that and disposes nothing, and
            ' the null connection then routes each lookup to the API.
            Using conn As SqlConnection = If(AppSettings.AsOfferteUsesApi, Nothing, New SqlConnection(AppSettings.AsOfferteConnectionString))
                If conn IsNot Nothing Then conn.Open()
                For capIdx = 0 To order.Count - 1
                    Dim cap = chapters(order(capIdx))
                    For Each modello In cap.ModelOrder
                        Dim agg = cap.Models(modello)
                        ' There is one lookup per model per chapter, so a model found in two rooms
                        ' is looked up twice.
                        Dim art = If(conn Is Nothing,
                                     AcadSelectorApiClient.GetCatalogArticleForPrint(AppSettings.AsOfferteApiBaseUrl, lic.ApiKey, lic.TableName, lic.CodiceCliente, agg.LookupModello),
                                     OfferteRepository.GetCatalogArticleForPrint(conn, agg.LookupModello))
                        ' A model missing from the catalog still gets a row, carrying only its
                        ' name.
                        If art Is Nothing Then art = New OfferteRepository.OfferPrintArticle With {.Modello = agg.LookupModello}
                        ' Chapters are numbered from 1 in first-seen order.
                        art.CapIdx = capIdx + 1
                        art.CapNome = cap.Nome
                        art.Posizione = String.Join(", ", agg.Positions)
                        art.Quantita = agg.Count
                        ' Each total is unit price × quantity: a unit price of 12.5 with 4 blocks
                        ' gives 50.
                        art.L01PrezzoTot = art.L01PrezzoUnit * agg.Count
                        art.L02PrezzoTot = art.L02PrezzoUnit * agg.Count
                        art.L03PrezzoTot = art.L03PrezzoUnit * agg.Count
                        art.PrezzoTotConLavorazioni = art.PrezzoUnitConLavorazioni * agg.Count
                        articles.Add(art)
                    Next
                Next
            End Using
            ' Numero is the file name without extension, or "" for an unsaved drawing. .Oggetto =
            ' .Numero reads the value just set in the same initializer.
            Dim header As New OfferteRepository.OfferPrintHeader With {
                .Numero = Path.GetFileNameWithoutExtension(If(canvas.Document.FileName, "")), .Oggetto = .Numero}
            Return BuildData(header, articles)
        End Function

        ''' <summary>
        ''' The report's data: table "Offerta" (one row: the header, plus the banner images chosen
        ''' in the settings as full paths) and table "Articoli" (one row per article).
        ''' </summary>
        Private Function BuildData(header As OfferteRepository.OfferPrintHeader, articles As List(Of OfferteRepository.OfferPrintArticle)) As DataSet
            Dim data As New DataSet("Offerta")
            Dim hdrTable = ToTable("Offerta", {header})
            ' A blank setting stays "" instead of becoming the base folder. Whether the file
            ' exists is not checked.
            Dim bannerPath = Function(file As String) If(String.IsNullOrWhiteSpace(file), "", Path.Combine(AppSettings.ReportBannersBasePath, file))
            ' The four banner columns are added after ToTable and then filled on the single header
            ' row.
            For Each banner In {"TopBanner", "BottomBanner", "BannerPgIni", "Firma"}
                hdrTable.Columns.Add(banner, GetType(String))
            Next
            hdrTable.Rows(0)("TopBanner") = bannerPath(AppSettings.ReportBannerTopBanner)
            hdrTable.Rows(0)("BottomBanner") = bannerPath(AppSettings.ReportBannerBottomBanner)
            hdrTable.Rows(0)("BannerPgIni") = bannerPath(AppSettings.ReportBannerBannerPgIni)
            hdrTable.Rows(0)("Firma") = bannerPath(AppSettings.ReportBannerFirma)
            data.Tables.Add(hdrTable)
            data.Tables.Add(ToTable("Articoli", articles))
            Return data
        End Function

        ''' <summary>
        ''' Makes one column per public property of T. The same props array builds the columns and
        ''' every row, so values line up by position. Null property values are stored as DBNull.
        ''' </summary>
        Private Function ToTable(Of T)(name As String, items As IEnumerable(Of T)) As DataTable
            Dim table As New DataTable(name)
            Dim props = GetType(T).GetProperties()
            For Each p In props
                ' DataColumn does not accept Nullable types, so a Nullable(Of X) property becomes
                ' a column of type X.
                table.Columns.Add(p.Name, If(Nullable.GetUnderlyingType(p.PropertyType), p.PropertyType))
            Next
            For Each item In items
                table.Rows.Add(props.Select(Function(p) If(p.GetValue(item), DBNull.Value)).ToArray())
            Next
            Return table
        End Function

    End Module
End Namespace
