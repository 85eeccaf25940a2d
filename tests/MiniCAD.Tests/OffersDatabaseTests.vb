Imports System.Data
Imports System.Data.SqlClient
Imports MiniCAD.Commands
Imports MiniCAD.Drawing
Imports MiniCAD.Entities
Imports MiniCAD.Forms
Imports MiniCADLicensing

''' <summary>The offers database on the SQL Server stand-in, created from the schema the program ships.</summary>
Public Class OffersDatabaseTests
    Inherits IsolatedUserFolder

    ''' <summary>
    ''' Each instance starts a server on its own temporary folder, built from the shipped schema, so
    ''' no test sees another's rows.
    ''' </summary>
    Private ReadOnly _server As New StandInServer("sqlserver", $"""{Path.Combine(Path.GetTempPath(), "minicad-sql-" & Guid.NewGuid().ToString("N"))}"" ""{Path.Combine(Ui.RepoRoot(), "002_MiniCAD", "src", "Database")}""")

    Private ReadOnly Property ConnectionString As String
        Get
            ' Pooling is off, so connections are really closed before the server is shut down in
            ' Cleanup.
            Return $"Server=127.0.0.1,{_server.Port};Database=AsOfferte;User Id=minicad;Password=minicad;Pooling=false"
        End Get
    End Property

    Protected Overrides Sub Cleanup()
        _server.Dispose()
    End Sub

    ''' <summary>
    ''' The connection comes back open, and the caller disposes it.
    ''' </summary>
    Private Function Open() As SqlConnection
        Dim conn As New SqlConnection(ConnectionString)
        conn.Open()
        Return conn
    End Function

    ''' <summary>A catalog article, an offer "Sole" with chapter "Cucina" holding it twice (P1) and an unknown model.</summary>
    Private Function CreateOffer(conn As SqlConnection) As Integer
        ' The catalog article is written outside the transaction, under Father 0; its Modello is
        ' what the offer's first article refers to.
        Using cmd As New SqlCommand("INSERT INTO Articoli (Father, Modello, db_Italiano, Marca, L01_PrezzoUnit, AcadBlk2D) VALUES (0, @m, @d, @b, @p, @blk)", conn)
            cmd.Parameters.AddWithValue("@m", "FRY-40")
            cmd.Parameters.AddWithValue("@d", "Friggitrice 40 l")
            cmd.Parameters.AddWithValue("@b", "Acme")
            cmd.Parameters.AddWithValue("@p", 1200.5)
            cmd.Parameters.AddWithValue("@blk", "B2D_FRY.dwg")
            cmd.ExecuteNonQuery()
        End Using
        ' Header, chapter and both articles are committed together.
        Using tx = conn.BeginTransaction()
            Dim offer = OfferteRepository.InsertOffer(conn, tx, 0, "Offerta 7", New OfferteRepository.OfferHeaderInfo With {.RagioneSociale = "Ristorante Sole"})
            Dim chapter = OfferteRepository.InsertChapter(conn, tx, offer, "Cucina", 1)
            Dim idx As Integer
            ' InsertArticolo returns True when the model is found in the catalog (FRY-40) and
            ' False when it is not (NOPE). The unknown row is still stored: the next test reads
            ' two articles, the second listed by its block name.
            Assert.True(OfferteRepository.InsertArticolo(conn, tx, chapter, 1, "P1", "FRY-40", "B2D_FRY", 2, idx))
            Assert.False(OfferteRepository.InsertArticolo(conn, tx, chapter, 2, "", "NOPE", "B2D_NOPE", 1, idx))
            tx.Commit()
            Return offer
        End Using
    End Function

    <Fact>
    Public Sub Offer_chapters_positions_and_prices_are_kept()
        Using conn = Open()
            Dim offer = CreateOffer(conn)

            ' GetFolders lists the new offer by its Idx.
            Assert.Contains(OfferteRepository.GetFolders(conn), Function(f) f.Idx = offer)
            Assert.Equal("Ristorante Sole", OfferteRepository.GetOfferHeaderForPrint(conn, offer).RagioneSociale)
            Dim articles = OfferteRepository.GetArticlesForPrintFromOffer(conn, offer)
            ' The known article is listed by its catalog model; the unknown one by its block name,
            ' B2D_NOPE.
            Assert.Equal({"FRY-40", "B2D_NOPE"}, articles.Select(Function(a) a.Modello))
            Dim fryer = articles(0)
            Assert.Equal("Cucina", fryer.CapNome)
            Assert.Equal("Friggitrice 40 l", fryer.DescBreve)
            Assert.Equal(2.0, fryer.Quantita)
            ' The unit price comes from the catalog row, 1200.5.
            Assert.Equal(1200.5, fryer.L01PrezzoUnit)
            ' The price with processing starts at the list price, and the total is price x quantity.
            Assert.Equal(2401.0, fryer.PrezzoTotConLavorazioni)

            ' These rows are in the same order as the print rows: rows(0) is the fryer with P1 and
            ' rows(1) the unknown article with no position.
            Dim rows = OfferteRepository.GetArticlesForOffer(conn, offer)
            Using tx = conn.BeginTransaction()
                ' AppendPosizione joins the new position to an existing one with ", ": P1 becomes
                ' "P1, P2". An empty position takes the new one alone, so the second article
                ' becomes "P3".
                OfferteRepository.AppendPosizione(conn, tx, rows(0).ArticoloIdx, "P2")
                OfferteRepository.AppendPosizione(conn, tx, rows(1).ArticoloIdx, "P3")
                tx.Commit()
            End Using
            Assert.Equal({"P1, P2", "P3"}, OfferteRepository.GetArticlesForOffer(conn, offer).Select(Function(a) a.Posizione))
        End Using
    End Sub

    <Fact>
    Public Sub Deleting_a_chapter_removes_its_articles_and_a_rollback_keeps_them()
        Using conn = Open()
            Dim offer = CreateOffer(conn)
            ' The offer has a single chapter, which holds both of its articles.
            Dim chapter = OfferteRepository.GetChaptersForOffer(conn, offer).Single()
            Using tx = conn.BeginTransaction()
                OfferteRepository.DeleteChapter(conn, tx, chapter.ChapterIdx)
                ' Rolled back, the delete leaves both articles, so the count is still 2.
                tx.Rollback()
            End Using
            Assert.Equal(2, OfferteRepository.GetArticlesForOffer(conn, offer).Count)

            Using tx = conn.BeginTransaction()
                ' Committed, the delete removes the chapter and, with it, both of its articles.
                OfferteRepository.DeleteChapter(conn, tx, chapter.ChapterIdx)
                tx.Commit()
            End Using
            Assert.Empty(OfferteRepository.GetArticlesForOffer(conn, offer))
            Assert.Empty(OfferteRepository.GetChaptersForOffer(conn, offer))
        End Using
    End Sub

    <Fact>
    Public Sub Print_offer_from_the_drawing_prices_its_blocks_from_the_catalog()
        Using conn = Open()
            ' Only the catalog row matters here; the offer this creates is not used by the drawing
            ' print.
            CreateOffer(conn)
        End Using
        ' The "prova" profile points the offers connection at this database, which the print from
        ' the drawing reads.
        AppSettings.SaveAsOfferteConnectionProfile("prova", ConnectionString)
        Dim canvas As New DrawingCanvas()
        For i = 1 To 3
            ' Three blocks with the same model and chapter, at P1 to P3.
            canvas.Document.AddEntity(New BlockReference("B2D_FRY", New PointF(i * 100, 0)) With {.Layer = CreaOffertaCommand.ArticleLayer, .Attributes = {"FRY-40", "", "", "P" & i, "Cucina"}})
        Next
        Dim preview = Ui.ReportPreviewData()

        OffertaReportPrinter.PrintFromDrawing(Nothing, canvas)

        ' The three blocks become one priced row; Single fails if they are split.
        Dim row = preview().Tables("Articoli").Rows.Cast(Of DataRow)().Single()
        Assert.Equal("Friggitrice 40 l", row("DescBreve"))
        Assert.Equal(3.0, row("Quantita"))
        ' The total is quantity times the catalog price: 3 × 1200.5 = 3601.5.
        Assert.Equal(3601.5, row("L01PrezzoTot"))
        Assert.Equal("Cucina", row("CapNome"))
    End Sub

    <Fact>
    Public Sub A_catalog_article_is_copied_into_another_family_with_a_new_model()
        Using conn = Open()
            ' InsertFamiglia takes the father (0 for the top level) and returns the new family's
            ' Idx.
            Dim family = AsOfferteRepository.InsertFamiglia(conn, 0, "Forni")
            ' Passing 0 as the source makes a new article with the given block file.
            Dim source = AsOfferteRepository.InsertArticolo(conn, family, "OVEN-1", 0, "B2D_OVEN.dwg")
            Dim extras = AsOfferteRepository.InsertFamiglia(conn, family, "Extra")
            ' Passing an existing article as the source copies it into the new family under the
            ' new model.
            Dim copy = AsOfferteRepository.InsertArticolo(conn, extras, "OVEN-1X", source)

            Assert.NotEqual(source, copy)
            Using cmd As New SqlCommand("SELECT Father, Modello, AcadBlk2D FROM Articoli WHERE Idx = @i", conn)
                cmd.Parameters.AddWithValue("@i", copy)
                Using r = cmd.ExecuteReader()
                    Assert.True(r.Read())
                    ' The copy has the new father and model but keeps the source's 2D block file.
                    ' The Idx is boxed with CObj so the array compares like with like against the
                    ' reader's values.
                    Assert.Equal({CObj(extras), "OVEN-1X", "B2D_OVEN.dwg"}, {r(0), r(1), r(2)})
                End Using
            End Using
            ' The path is built from the family names, from the top down, joined with a backslash.
            Assert.Equal("Forni\Extra", AsOfferteRepository.GetExtraFolderPath(conn, extras))
        End Using
    End Sub
End Class

''' <summary>The offers manager's grid (DevExpress stand-in) on an offer of the SQL Server stand-in.</summary>
Public Class OffersManagerTests
    Inherits IsolatedUserFolder

    ''' <summary>
    ''' Each instance starts a server on its own temporary folder, built from the shipped schema.
    ''' </summary>
    Private ReadOnly _server As New StandInServer("sqlserver", $"""{Path.Combine(Path.GetTempPath(), "minicad-sql-" & Guid.NewGuid().ToString("N"))}"" ""{Path.Combine(Ui.RepoRoot(), "002_MiniCAD", "src", "Database")}""")

    Protected Overrides Sub Cleanup()
        _server.Dispose()
    End Sub

    Private ReadOnly Property ConnectionString As String
        Get
            ' Pooling is off, so no connection stays open after disposal when the server is shut
            ' down.
            Return $"Server=127.0.0.1,{_server.Port};Database=AsOfferte;User Id=minicad;Password=minicad;Pooling=false"
        End Get
    End Property

    ''' <summary>Offer "Offerta Sole" (chapter "Cucina", article P1 FRY-40 x2) under <paramref name="father"/>; the offers profile points at it.</summary>
    Private Function CreateOffer(Optional father As Integer = 0) As Integer
        Dim offer As Integer
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            Using tx = conn.BeginTransaction()
                ' With father 0 the offer sits at the top of the tree; a part's Idx puts it inside
                ' that part.
                offer = OfferteRepository.InsertOffer(conn, tx, father, "Offerta Sole")
                Dim chapter = OfferteRepository.InsertChapter(conn, tx, offer, "Cucina", 1)
                Dim idx As Integer
                OfferteRepository.InsertArticolo(conn, tx, chapter, 1, "P1", "FRY-40", "B2D_FRY", 2, idx)
                tx.Commit()
            End Using
        End Using
        ' The profile is saved after the commit, so anything that opens it finds the offer
        ' complete.
        AppSettings.SaveAsOfferteConnectionProfile("prova", ConnectionString)
        Return offer
    End Function

    ''' <summary>A part (folder of offers) of the offers tree.</summary>
    Private Function CreatePart(name As String) As Integer
        ' A part is a row of the same table as offers, told apart by its Type. Father 0 puts it at
        ' the top.
        Using conn As New SqlConnection(ConnectionString), cmd As New SqlCommand("INSERT INTO [Offerte] (Father, Type, Nome) OUTPUT INSERTED.Idx VALUES (0, @t, @n)", conn)
            conn.Open()
            cmd.Parameters.AddWithValue("@t", OfferteRepository.PartType)
            cmd.Parameters.AddWithValue("@n", name)
            ' OUTPUT INSERTED.Idx makes ExecuteScalar return the part's new key.
            Return CInt(cmd.ExecuteScalar())
        End Using
    End Function

    Private Function Offers() As List(Of OfferteRepository.OffertaFolder)
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            ' A fresh connection is opened for each call, so each read sees only committed rows.
            Return OfferteRepository.GetFolders(conn)
        End Using
    End Function

    <Fact>
    Public Sub An_open_offer_shows_chapter_header_and_article_rows_with_their_rules()
        Dim offer = CreateOffer()

        Using manager As New OfferteManagerForm()
            manager.Show()
            Ui.CallPrivate(manager, "LoadOfferIntoTab", offer, "Offerta Sole")
            Dim grid = Ui.Find(Of DevExpress.XtraGrid.GridControl)(manager)
            Assert.NotNull(grid)
            ' Each grid row is flattened to its cells' formatted values joined by "|".
            Dim texts = grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) String.Join("|", r.Cells.Cast(Of DataGridViewCell)().Select(Function(c) Convert.ToString(c.FormattedValue)))).ToList()
            ' Chapter row (no price shown), the header row with the column captions, then the article.
            Assert.Equal(3, texts.Count)
            Assert.StartsWith("Cucina|", texts(0))
            ' A chapter row ends with two empty cells where the prices would go.
            Assert.EndsWith("||", texts(0))
            Assert.Contains(Localization.Loc.T("OfferteManagerForm_Col_PrezzoUnitario"), texts(1))
            Assert.StartsWith("P1|B2D_FRY|", texts(2))
            ' Commas become points, so the check holds whichever decimal separator the culture
            ' uses.
            Assert.EndsWith("|2.00", texts(2).Replace(",", "."))

            ' On an article only the position and the quantity can be edited.
            grid.CurrentCell = grid.Rows(2).Cells(1)
            ' Cell 1, the model, does not go into editing; cell 4, the quantity, does. CancelEdit
            ' leaves its value unchanged.
            Assert.False(grid.BeginEdit(False))
            grid.CurrentCell = grid.Rows(2).Cells(4)
            Assert.True(grid.BeginEdit(False))
            grid.CancelEdit()
        End Using
    End Sub

    <Fact>
    Public Sub Save_as_copies_header_chapters_and_articles_under_the_same_father()
        Dim folder = CreatePart("Ristoranti")
        Dim offer = CreateOffer(folder)
        Ui.UseAsOfferte()

        Using manager As New OfferteManagerForm()
            manager.Show()
            Ui.CallPrivate(manager, "LoadOfferIntoTab", offer, "Offerta Sole")
            ' The handler matches the input form by its title. OK accepts the proposed name, which
            ' the check below expects to be the name plus " - copia".
            Ui.WhenShown(Of Form)(Sub(f) Ui.Click(f, "OK"), Localization.Loc.T("OfferteManagerForm_Input_SaveAsTitle"))
            Dim message = Ui.AnswerMessageBox(DialogResult.OK)
            Ui.CallPrivate(manager, "OnSaveAs", Nothing, EventArgs.Empty)
            Assert.Equal(Localization.Loc.T("OfferteManagerForm_Title"), message())
        End Using

        ' The copy is found by name, since the original offer is also listed.
        Dim copy = Offers().Single(Function(o) o.Nome = "Offerta Sole - copia")
        ' The copy stays under the same part as the original.
        Assert.Equal(folder, copy.Father)
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            Assert.Equal("Cucina", OfferteRepository.GetChaptersForOffer(conn, copy.Idx).Single().Nome)
            Dim article = OfferteRepository.GetArticlesForOffer(conn, copy.Idx).Single()
            Assert.Equal({"P1", "B2D_FRY", "2"}, {article.Posizione, article.Modello, CStr(article.Quantita)})
        End Using
    End Sub

    <Fact>
    Public Sub A_save_that_fails_is_rolled_back_and_the_next_save_writes_its_deletes_and_new_rows()
        Dim offer = CreateOffer()
        Ui.UseAsOfferte()

        Using manager As New OfferteManagerForm()
            manager.Show()
            Ui.CallPrivate(manager, "LoadOfferIntoTab", offer, "Offerta Sole")
            ' One tab state is fetched and passed to each private call, so all of them work on the
            ' same tab.
            Dim state = Ui.CallPrivate(manager, "CurrentTabState")
            Dim grid = Ui.Find(Of DevExpress.XtraGrid.GridControl)(manager)
            ' Chapter and article are pasted as a new chapter, then the stored article is deleted.
            grid.Rows(0).Selected = True
            grid.Rows(2).Selected = True
            Ui.CallPrivate(manager, "CopySelectedRows", state)
            ' The selection holds the chapter row (0) and the article row (2). Pasting at -1 adds
            ' them as a new chapter; deleting row 2 then removes the stored article.
            Ui.CallPrivate(manager, "PasteRows", state, -1)
            Ui.CallPrivate(manager, "DeleteArticleAt", state, 2)
            ' A quantity too large for an article's count makes the first save fail after the
            ' delete and the new chapter's insert.
            grid.Rows(4).Cells(4).Value = 3000000000.0
            Dim failed = Ui.AnswerMessageBox(DialogResult.OK, message:=True)
            Ui.CallPrivate(manager, "OnSave", Nothing, EventArgs.Empty)
            ' The error text is formatted with an empty detail and trimmed, so only its fixed
            ' opening is compared with the message shown.
            Assert.StartsWith(Localization.Loc.T("OfferteManagerForm_Msg_SaveError", "").Trim(), failed())

            ' With a quantity that fits, the second save has to repeat the work the failed one
            ' rolled back.
            grid.Rows(4).Cells(4).Value = 3
            Dim saved = Ui.AnswerMessageBox(DialogResult.OK, message:=True)
            Ui.CallPrivate(manager, "OnSave", Nothing, EventArgs.Empty)
            Assert.Equal(Localization.Loc.T("OfferteManagerForm_Msg_Saved"), saved())
        End Using

        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            Dim chapters = OfferteRepository.GetChaptersForOffer(conn, offer)
            Assert.Equal(2, chapters.Count)
            Dim article = OfferteRepository.GetArticlesForOfferEdit(conn, offer).Single()
            ' Two chapters and one article, the pasted one, in the second chapter with quantity 3.
            ' This shows the delete and the new rows from the failed save were written again.
            Assert.Equal({chapters(1).ChapterIdx, 3}, {article.ChapterIdx, CInt(article.Quantita)})
        End Using
    End Sub

    <Fact>
    Public Sub An_article_form_keeps_the_decimals_it_shows_and_refuses_a_mistyped_number()
        Dim offer = CreateOffer()
        Ui.UseAsOfferte()
        ' The update has no WHERE, which here reaches only the one article row the offer holds.
        ' The weight 1.256 has three decimals.
        Using conn As New SqlConnection(ConnectionString), cmd As New SqlCommand("UPDATE [Offerte\Articoli] SET Peso = @p", conn)
            conn.Open()
            cmd.Parameters.AddWithValue("@p", 1.256)
            cmd.ExecuteNonQuery()
        End Using
        ' Both are filled in inside the handler and read only after the manager is closed.
        Dim saved As Func(Of String) = Nothing, refused As Func(Of String) = Nothing

        Using manager As New OfferteManagerForm()
            manager.Show()
            Ui.CallPrivate(manager, "LoadOfferIntoTab", offer, "Offerta Sole")
            Dim grid = Ui.Find(Of DevExpress.XtraGrid.GridControl)(manager)
            ' The current cell on the article row makes the double click open that article's form.
            grid.CurrentCell = grid.Rows(2).Cells(0)
            Ui.WhenShown(Of OfferArticleEditForm)(
                Sub(f)
                    ' Saved untouched, then with a weight typed wrongly.
                    saved = Ui.AnswerMessageBox(DialogResult.OK, message:=True)
                    Ui.Click(f, Localization.Loc.T("OfferArticleEditForm_Btn_Save"))
                    ' "1.5 kg" is not a number; the refusal message quotes it back.
                    Ui.PrivateField(Of TextBox)(f, "_txtPeso").Text = "1.5 kg"
                    refused = Ui.AnswerMessageBox(DialogResult.OK, message:=True)
                    Ui.Click(f, Localization.Loc.T("OfferArticleEditForm_Btn_SaveClose"))
                    ' This answers the question that follows the refusal; the form is then closed
                    ' without saving.
                    Ui.AnswerMessageBox(DialogResult.Yes)
                    f.Close()
                End Sub)
            Ui.CallPrivate(manager, "OnGridDoubleClick", Ui.CallPrivate(manager, "CurrentTabState"))
        End Using

        Assert.Equal(Localization.Loc.T("OfferArticleEditForm_Msg_Saved"), saved())
        Assert.Contains("1.5 kg", refused())
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            ' The weight is still 1.256 to six decimals: the untouched save kept all three
            ' decimals, and the refused one wrote nothing.
            Assert.Equal(1.256, OfferteRepository.GetArticleFullRow(conn, OfferteRepository.GetArticlesForOfferEdit(conn, offer).Single().ArticoloIdx).Peso, 6)
        End Using
    End Sub

    <Fact>
    Public Sub A_new_offer_is_stored_under_the_folder_picked_in_the_dialog()
        Dim folder = CreatePart("Ristoranti")
        AppSettings.SaveAsOfferteConnectionProfile("prova", ConnectionString)
        Ui.UseAsOfferte()

        Using manager As New OfferteManagerForm()
            manager.Show()
            Ui.WhenShown(Of CreaOffertaDialog)(
                Sub(f)
                    Dim tree = Ui.Find(Of TreeView)(f)
                    ' The part is found among the root node's children by its exact name.
                    tree.SelectedNode = tree.Nodes(0).Nodes.Cast(Of TreeNode)().Single(Function(n) n.Text = "Ristoranti")
                    Ui.Click(f, Localization.Loc.T("CreaOffertaDialog_Button_Create"))
                End Sub)
            Ui.CallPrivate(manager, "OnNewOffer", Nothing, EventArgs.Empty)
        End Using

        ' Single succeeds although the part is also stored in Offerte, so GetFolders lists the
        ' offer and not the part. Its father is the part picked in the dialog.
        Assert.Equal(folder, Offers().Single().Father)
    End Sub

    <Fact>
    Public Sub Print_offer_uses_the_report_saved_by_the_designer()
        Dim offer = CreateOffer()
        Directory.CreateDirectory(ReportDesigner.CustomReportsFolder)
        Dim designed As New DevExpress.XtraReports.UI.XtraReport With {.DisplayName = "Offerta", .PaperKind = DevExpress.Drawing.Printing.DXPaperKind.A4}
        ' The layout is saved in the custom reports folder under "Offerta.repx", where the print
        ' looks for the designed report.
        designed.SaveLayoutToXml(Path.Combine(ReportDesigner.CustomReportsFolder, "Offerta.repx"))
        Dim header As String = Nothing, rows As Integer
        Ui.WhenShown(Of Form)(
            Sub(f)
                ' The form shown for the print is read and closed: its label text and the number
                ' of rows in its grid.
                header = Ui.Find(Of Label)(f).Text
                rows = Ui.Find(Of DataGridView)(f).Rows.Count
                f.Close()
            End Sub)
        Dim canvas As New DrawingCanvas()
        canvas.Document.FileName = Path.Combine(UserFolder, "sole.mcd")
        OffertaLink.Save(canvas.Document.FileName, offer, "Offerta Sole")

        OffertaReportPrinter.PrintFromDatabase(Nothing, canvas)

        ' "(A4)" in the header shows the designed layout's paper was used; the single row is the
        ' offer's one article.
        Assert.Contains("(A4)", header)
        Assert.Equal(1, rows)
    End Sub

    <Fact>
    Public Sub Create_offer_from_the_drawing_writes_chapters_and_articles()
        AppSettings.SaveAsOfferteConnectionProfile("prova", ConnectionString)
        Ui.UseAsOfferte()
        Dim canvas As New DrawingCanvas()
        For Each label In {"P1", "P2"}
            ' Both references stand at the same point. Only their positions differ, and they merge
            ' into one article.
            canvas.Document.AddEntity(New BlockReference("B2D_FRY", New PointF(0, 0)) With {.Layer = CreaOffertaCommand.ArticleLayer, .Attributes = {"FRY-40", "", "", label, "Cucina"}})
        Next
        Ui.WhenShown(Of CreaOffertaDialog)(Sub(f) Ui.Click(f, Localization.Loc.T("CreaOffertaDialog_Button_Create")))
        ' The confirmation message is answered so the command is not held up.
        Ui.AnswerMessageBox(DialogResult.OK)

        canvas.ActivateCommand(New CreaOffertaCommand(canvas))

        Dim offer = Offers().Single()
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            Dim article = OfferteRepository.GetArticlesForOffer(conn, offer.Idx).Single()
            Assert.Equal({"P1, P2", "2"}, {article.Posizione, CStr(article.Quantita)})
            Assert.Equal("Cucina", OfferteRepository.GetChaptersForOffer(conn, offer.Idx).Single().Nome)
        End Using
    End Sub

    <Fact>
    Public Sub Sync_offer_removes_blocks_the_offer_lacks_and_places_its_missing_positions()
        ' The catalog article links FRY-40 to the block file, so the missing fryer can be loaded
        ' from the DWG written below.
        Using conn As New SqlConnection(ConnectionString), cmd As New SqlCommand("INSERT INTO Articoli (Father, Modello, AcadBlk2D) VALUES (0, 'FRY-40', 'B2D_FRY.dwg')", conn)
            conn.Open()
            cmd.ExecuteNonQuery()
        End Using
        Dim offer = CreateOffer()
        Ui.UseAsOfferte()
        Dim blocks = Path.Combine(UserFolder, "blocchi")
        Ui.WriteDwg(Path.Combine(blocks, "B2D_FRY.dwg"), New LineEntity(New PointF(0, 0), New PointF(600, 0)))
        AppSettings.BlocksBasePath = blocks
        Dim canvas As New DrawingCanvas()
        ' The link is saved against this file name, which the sync uses to find its offer.
        canvas.Document.FileName = Path.Combine(UserFolder, "sole.dwg")
        OffertaLink.Save(canvas.Document.FileName, offer, "Offerta Sole")
        ' This block stands for position P9 of model OLD, which the offer does not hold, so the
        ' sync has to remove it.
        canvas.Document.AddEntity(New BlockReference("B2D_OLD", New PointF(0, 0)) With {.Layer = "2D-WIRE", .Attributes = {"OLD", "", "", "P9", ""}})

        ' The handler applies the proposed changes in the confirmation dialog.
        Ui.WhenShown(Of SyncConfirmDialog)(Sub(f) Ui.Click(f, Localization.Loc.T("SyncOffertaCommand_ConfirmDialog_Apply")))
        ' The offer's room is not drawn: no room is created for it.
        Ui.AnswerMessageBox(DialogResult.No)
        canvas.ActivateCommand(New SyncOffertaCommand(canvas))
        ' The group is placed by its point and its direction; then the summary is shown.
        Dim summary = Ui.AnswerMessageBox(DialogResult.OK)
        ' The first point places the group and the second gives its direction, here along +x from
        ' (5000,5000) to (6000,5000).
        canvas.InjectPoint(New PointF(5000, 5000))
        canvas.InjectPoint(New PointF(6000, 5000))
        Assert.Equal(Localization.Loc.T("SyncOffertaCommand_Title"), summary())

        ' P9 is not in the offer; FRY-40 x2 is: P1 and one more fryer without a position yet.
        Dim placed = canvas.Document.Entities.OfType(Of BlockReference)().ToList()
        Assert.Equal(2, placed.Count)
        ' P9 was removed, and the fryers were placed, one of them at P1.
        Assert.DoesNotContain(placed, Function(b) b.Attributes(3) = "P9")
        Assert.Contains(placed, Function(b) b.Attributes(3) = "P1")
    End Sub

    <Fact>
    Public Sub The_report_designer_saves_a_new_report_and_opens_it_again()
        AppSettings.SaveAsOfferteConnectionProfile("prova", ConnectionString)
        Ui.UseAsOfferte()
        Dim saved = Path.Combine(ReportDesigner.CustomReportsFolder, "Offerta.repx")
        ' The first round chooses New in the choice dialog; the designer that opens is given the
        ' save path, and its first toolbar button is clicked before it is closed.
        Ui.WhenShown(Of ReportDesignerChoiceDialog)(Sub(f) Ui.Click(f, Localization.Loc.T("ReportDesignerChoiceDialog_Btn_New")))
        Ui.WhenShown(Of DevExpress.XtraReports.UserDesigner.XRDesignFormEx)(
            Sub(f)
                Ui.AnswerFileDialog(saved)
                Ui.Find(Of ToolStrip)(f).Items(0).PerformClick()
                f.Close()
            End Sub)
        Using owner As New Form()
            ' Each call opens the choice dialog first, and the handlers set up above answer it.
            ReportDesigner.ShowDesigner(owner)
            Assert.True(File.Exists(saved))

            Dim reopened As String = Nothing
            Ui.WhenShown(Of ReportDesignerChoiceDialog)(
                Sub(f)
                    ' The report saved in the first round is the first entry in the list, and it
                    ' is opened for editing.
                    Ui.Find(Of ListBox)(f).SelectedIndex = 0
                    Ui.Click(f, Localization.Loc.T("ReportDesignerChoiceDialog_Btn_EditSelected"))
                End Sub)
            Ui.WhenShown(Of DevExpress.XtraReports.UserDesigner.XRDesignFormEx)(
                Sub(f)
                    reopened = f.Text
                    f.Close()
                End Sub)
            ReportDesigner.ShowDesigner(owner)
            ' The reopened designer's title holds the new report's default name, which shows the
            ' saved file was loaded.
            Assert.Contains(Localization.Loc.T("ReportDesigner_NewReportName"), reopened)
        End Using
    End Sub

    <Fact>
    Public Sub Assign_article_attributes_makes_the_block_a_new_catalog_article()
        AppSettings.SaveAsOfferteConnectionProfile("prova", ConnectionString)
        Ui.UseAsOfferte()
        Dim blocks = Path.Combine(UserFolder, "blocchi")
        Directory.CreateDirectory(blocks)
        AppSettings.BlocksBasePath = blocks
        Dim canvas As New DrawingCanvas()
        Dim def As New BlockDefinition("SEDIA")
        def.AddEntity(New LineEntity(New PointF(0, 0), New PointF(500, 0)) With {.Layer = "Layout"})
        Dim chair As New BlockReference("SEDIA", New PointF(0, 0)) With {.Definition = def, .Layer = "Layout"}
        canvas.Document.AddEntity(chair)

        Ui.WhenShown(Of AssignArticleAttributesDialog)(
            Sub(d)
                ' OK is clicked with only the model filled in; the description is typed
                ' afterwards, before the article is created.
                Ui.PrivateField(Of TextBox)(d, "_txtModel").Text = "SEDIA-1"
                Ui.Click(d, Localization.Loc.T("Common_OK"))
                Ui.PrivateField(Of TextBox)(d, "_txtDescr").Text = "Sedia rossa"
                Ui.Click(d, Localization.Loc.T("AssignArticleAttributesCommand_Button_CreateArticle"))
            End Sub)
        ' The save dialog is matched by its title and answered with the path in the blocks folder,
        ' named after the new model.
        Ui.AnswerFileDialog(Path.Combine(blocks, "B2D_SEDIA-1.dwg"), Localization.Loc.T("AssignArticleAttributesCommand_Dlg_SaveDwgTitle"))
        canvas.ActivateCommand(New AssignArticleAttributesCommand(canvas))
        ' The point at (0,0) picks the chair reference, whose insertion point is there.
        canvas.InjectPoint(New PointF(0, 0))

        ' Attribute 0, the model, is set on the picked reference.
        Assert.Equal("SEDIA-1", chair.Attributes(0))
        Assert.True(File.Exists(Path.Combine(blocks, "B2D_SEDIA-1.dwg")))
        Using conn As New SqlConnection(ConnectionString), cmd As New SqlCommand("SELECT db_Italiano FROM Articoli WHERE Modello = 'SEDIA-1'", conn)
            conn.Open()
            ' The description typed in the dialog is stored as the catalog article's db_Italiano.
            Assert.Equal("Sedia rossa", cmd.ExecuteScalar())
        End Using
    End Sub
End Class
