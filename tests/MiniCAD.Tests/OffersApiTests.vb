Imports System.Data
Imports System.Data.SqlClient
Imports MiniCAD.Commands
Imports MiniCAD.Drawing
Imports MiniCAD.DXF
Imports MiniCAD.Entities
Imports MiniCAD.Forms
Imports MiniCAD.Licensing
Imports MiniCAD.Localization
Imports MiniCADLicensing

''' <summary>
''' The offers web API mode ("Usa API web") on the offers API stand-in (stubs/offersapi), which works
''' on the offers database of the SQL Server stand-in. Each test begins behind the licence gate: it
''' sets the licence a verification would have set.
''' </summary>
Public Class OffersApiTests
    Inherits IsolatedUserFolder

    ''' <summary>
    ''' The same key is given to the API server at its start and put into the licence; changing the
    ''' licence's key makes the two differ.
    ''' </summary>
    Private Const ApiKey As String = "chiave-prova"
    ''' <summary>
    ''' Each instance gets its own temporary data folder (a GUID with no dashes) and the schema
    ''' folder from the repository. Both paths are quoted so that spaces in them stay in one
    ''' argument.
    ''' </summary>
    Private ReadOnly _sql As New StandInServer("sqlserver", $"""{Path.Combine(Path.GetTempPath(), "minicad-sql-" & Guid.NewGuid().ToString("N"))}"" ""{Path.Combine(Ui.RepoRoot(), "002_MiniCAD", "src", "Database")}""")
    ''' <summary>
    ''' This is created in the constructor after the field initializers, because its arguments need
    ''' the connection string, which needs the SQL server's port.
    ''' </summary>
    Private ReadOnly _api As StandInServer
    Private ReadOnly _canvas As New DrawingCanvas()

    Private ReadOnly Property ConnectionString As String
        Get
            ' With pooling off, a disposed connection is really closed and does not stay open
            ' against the server when it is shut down in Cleanup.
            Return $"Server=127.0.0.1,{_sql.Port};Database=AsOfferte;User Id=minicad;Password=minicad;Pooling=false"
        End Get
    End Property

    Public Sub New()
        _api = New StandInServer("offersapi", $"{ApiKey} ""{ConnectionString}""")
        LicenseGate.IsDemoMode = False
        ' This sets the licence state directly rather than through a verification; the API key
        ' inside it is what the API calls present.
        LicenseGate.CurrentLicense = New LicensePayload With {.ApiKey = ApiKey, .TableName = "Licenze", .CodiceCliente = "000042"}
        ' The "web" profile points the offers connection at the API's base URL, and UseAsOfferte
        ' then takes that profile into use.
        AppSettings.SaveAsOfferteConnectionProfileApi("web", _api.BaseUrl)
        Ui.UseAsOfferte()
    End Sub

    Protected Overrides Sub Cleanup()
        ' The licence is shared state, so it is cleared for the next test. The API is shut down
        ' before the database it works on.
        LicenseGate.CurrentLicense = Nothing
        _api.Dispose()
        _sql.Dispose()
    End Sub

    Private Function Sql(text As String, ParamArray args As Object()) As Object
        Using conn As New SqlConnection(ConnectionString), cmd As New SqlCommand(text, conn)
            conn.Open()
            For i = 0 To args.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, args(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Family "Friggitrici" holding the fryer FRY-40 (block B2D_FRY.dwg, 1200.50).</summary>
    Private Function AddCatalogArticle() As Integer
        ' Father 0 puts the family at the top of the catalog; its new Idx becomes the article's
        ' Father.
        Dim family = CInt(Sql("INSERT INTO Famiglie (Father, Italiano) OUTPUT INSERTED.Idx VALUES (0, @p0)", "Friggitrici"))
        Sql("INSERT INTO Articoli (Father, Modello, db_Italiano, Marca, L01_PrezzoUnit, AcadBlk2D) VALUES (@p0, 'FRY-40', 'Friggitrice 40 l', 'Acme', 1200.5, 'B2D_FRY.dwg')", family)
        Return family
    End Function

    ''' <summary>Offer "Offerta Sole": chapter "Cucina" with FRY-40 x2 at P1, written in SQL mode.</summary>
    Private Function CreateOffer() As Integer
        AddCatalogArticle()
        ' The offer is written over SQL in one transaction and committed, so the API reads only
        ' finished rows.
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            Using tx = conn.BeginTransaction()
                Dim offer = OfferteRepository.InsertOffer(conn, tx, 0, "Offerta Sole", New OfferteRepository.OfferHeaderInfo With {.RagioneSociale = "Ristorante Sole"})
                Dim chapter = OfferteRepository.InsertChapter(conn, tx, offer, "Cucina", 0)
                Dim idx As Integer
                ' idx receives the new row's key; the tests do not use it.
                OfferteRepository.InsertArticolo(conn, tx, chapter, 1, "P1", "FRY-40", "FRY-40", 2, idx)
                tx.Commit()
                Return offer
            End Using
        End Using
    End Function

    <Fact>
    Public Sub Insert_catalog_block_lists_the_catalog_from_the_api()
        Dim blocks = Path.Combine(UserFolder, "blocchi")
        ' The DWG's file name matches the article's AcadBlk2D, so the catalog entry resolves to
        ' this one-line drawing.
        Ui.WriteDwg(Path.Combine(blocks, "B2D_FRY.dwg"), New LineEntity(New PointF(0, 0), New PointF(400, 0)))
        AppSettings.BlocksBasePath = blocks
        AddCatalogArticle()

        ' The handler is registered before the selector opens. It picks the family node under the
        ' root, the first article, and then Insert.
        Ui.WhenShown(Of AsOfferteSelectorForm)(
            Sub(f)
                Dim tree = Ui.Find(Of TreeView)(f)
                tree.SelectedNode = tree.Nodes(0).Nodes.Cast(Of TreeNode)().Single(Function(n) n.Text.Contains("Friggitrici"))
                Ui.Find(Of ListView)(f).Items(0).Selected = True
                Ui.Click(f, Loc.T("AsOfferteSelectorForm_Btn_Insert"))
            End Sub)
        ' The command hands its next round to the canvas's window.
        Assert.NotEqual(IntPtr.Zero, _canvas.Handle)
        _canvas.ActivateCommand(New InsertCatalogBlockCommand(_canvas))
        ' The block is placed by the points given to the canvas; both are at (500,500), which is
        ' where the reference ends up.
        _canvas.InjectPoint(New PointF(500, 500))
        _canvas.InjectPoint(New PointF(500, 500))
        ' The command then offers the catalog again for the next block.
        Ui.WhenShown(Of AsOfferteSelectorForm)(Sub(f) Ui.Click(f, Loc.T("Common_Cancel")))
        ' DoEvents runs the queued round, so the second selector opens and is cancelled.
        Application.DoEvents()

        Dim placed = _canvas.Document.Entities.OfType(Of BlockReference)().Single()
        Assert.Equal(New PointF(500, 500), placed.InsertionPoint)
        ' The definition was loaded from the DWG, which holds one line.
        Assert.Equal(1, placed.Definition.Entities.Count)
    End Sub

    <Fact>
    Public Sub Create_offer_from_the_drawing_writes_the_same_rows_as_SQL_mode()
        AddCatalogArticle()
        For i = 1 To 2
            ' Attributes are read by index: 0 is the model, 3 the position and 4 the chapter. Both
            ' blocks carry FRY-40 in "Cucina", at P1 and P2.
            _canvas.Document.AddEntity(New BlockReference("B2D_FRY", New PointF(i * 100, 0)) With {.Layer = CreaOffertaCommand.ArticleLayer, .Attributes = {"FRY-40", "", "", "P" & i, "Cucina"}})
        Next
        Ui.WhenShown(Of CreaOffertaDialog)(Sub(f) Ui.Click(f, Loc.T("CreaOffertaDialog_Button_Create")))
        Dim message = Ui.AnswerMessageBox(DialogResult.OK)

        ' The command runs as it is activated: the dialog is clicked and the message answered by
        ' the handlers set up above.
        _canvas.ActivateCommand(New CreaOffertaCommand(_canvas))

        Assert.Equal(Loc.T("CreaOffertaCommand_Caption_CreaOfferta"), message())
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            Dim offer = OfferteRepository.GetFolders(conn).Single()
            Dim article = OfferteRepository.GetArticlesForPrintFromOffer(conn, offer.Idx).Single()
            ' The two blocks merge into one article row: positions "P1, P2" and quantity 2, in the
            ' same form SQL mode writes.
            Assert.Equal({"Cucina", "FRY-40", "P1, P2", "2"}, {article.CapNome, article.Modello, article.Posizione, CStr(article.Quantita)})
        End Using
    End Sub

    <Fact>
    Public Sub An_offer_edited_in_the_offers_manager_is_saved_through_the_api()
        Dim offer = CreateOffer()

        Using manager As New OfferteManagerForm()
            manager.Show()
            ' The load is private and called by reflection. Row 2 is the article and cell 4 its
            ' quantity, after the chapter row and the header row.
            Ui.CallPrivate(manager, "LoadOfferIntoTab", offer, "Offerta Sole")
            Dim grid = Ui.Find(Of DevExpress.XtraGrid.GridControl)(manager)
            grid.Rows(2).Cells(4).Value = 5
            Dim message = Ui.AnswerMessageBox(DialogResult.OK)
            Ui.CallPrivate(manager, "OnSave", Nothing, EventArgs.Empty)
            Assert.Equal(Loc.T("OfferteManagerForm_Title"), message())
        End Using

        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            ' Reading the quantity straight from the database shows that the save went through the
            ' API.
            Assert.Equal(5.0, OfferteRepository.GetArticlesForOfferEdit(conn, offer).Single().Quantita)
        End Using
    End Sub

    <Fact>
    Public Sub Print_offer_collects_header_and_rows_from_the_api()
        Dim offer = CreateOffer()
        _canvas.Document.FileName = Path.Combine(UserFolder, "sole.mcd")
        ' The link ties the drawing's file name to the offer, and the printer uses that link to
        ' find which offer to collect.
        OffertaLink.Save(_canvas.Document.FileName, offer, "Offerta Sole")
        ' The returned function gives the data set that was handed to the report preview.
        Dim preview = Ui.ReportPreviewData()

        OffertaReportPrinter.PrintFromDatabase(Nothing, _canvas)

        Dim data = preview()
        Assert.Equal("Ristorante Sole", data.Tables("Offerta").Rows(0)("RagioneSociale"))
        Dim row = data.Tables("Articoli").Rows.Cast(Of DataRow)().Single()
        Assert.Equal({"FRY-40", "Friggitrice 40 l", "2"}, {CStr(row("Modello")), CStr(row("DescBreve")), CStr(row("Quantita"))})
    End Sub

    <Fact>
    Public Sub A_wrong_key_is_refused_and_a_server_that_is_down_gives_the_programs_message()
        Dim offer = CreateOffer()
        _canvas.Document.FileName = Path.Combine(UserFolder, "sole.mcd")
        OffertaLink.Save(_canvas.Document.FileName, offer, "Offerta Sole")
        ' The licence now presents a key the API server was not started with; the refusal's
        ' message carries the 401 status.
        LicenseGate.CurrentLicense.ApiKey = "altra"
        Dim refused = Assert.ThrowsAny(Of InvalidOperationException)(Sub() OffertaReportPrinter.CollectFromDatabase(offer))
        Assert.Contains("401", refused.Message)

        ' With the API shut down, the print does not throw; it shows its own message, whose
        ' caption is checked.
        _api.Dispose()
        Dim message = Ui.AnswerMessageBox(DialogResult.OK)
        OffertaReportPrinter.PrintFromDatabase(Nothing, _canvas)
        Assert.Equal(Loc.T("OffertaReportPrinter_Title"), message())
    End Sub
End Class
