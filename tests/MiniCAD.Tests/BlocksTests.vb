Imports MiniCAD.Commands
Imports MiniCAD.Drawing
Imports MiniCAD.DXF
Imports MiniCAD.Entities
Imports MiniCAD.Localization

''' <summary>Blocks and article blocks on the canvas, with their dialogs answered as a user would.</summary>
Public Class BlocksTests
    Inherits IsolatedUserFolder

    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test starts on a fresh,
    ''' empty canvas and document.
    ''' </summary>
    Private ReadOnly _canvas As New DrawingCanvas()

    ''' <summary>
    ''' The list is in document order, and the tests index into it: (1) is the block inserted
    ''' second, and the labels are matched to blocks by position.
    ''' </summary>
    Private Function Blocks() As List(Of BlockReference)
        Return _canvas.Document.Entities.OfType(Of BlockReference)().ToList()
    End Function

    ''' <summary>A drawing file of one 600 x 600 square, as a block library holds.</summary>
    Private Function BlockFile(folder As String, name As String) As String
        Dim file = Path.Combine(folder, name)
        ' The file holds only this one polyline, so a block made from it has exactly one entity
        ' (see the executive symbol test).
        Ui.WriteDwg(file, New PolylineEntity({New PointF(0, 0), New PointF(600, 0), New PointF(600, 600), New PointF(0, 600)}, True))
        Return file
    End Function

    <Fact>
    Public Sub Create_a_block_from_the_selection_and_insert_it_again()
        Dim lines = New List(Of EntityBase) From {
            New LineEntity(New PointF(0, 0), New PointF(100, 0)) With {.Layer = "Layout"},
            New LineEntity(New PointF(0, 0), New PointF(0, 100)) With {.Layer = "Layout"}}
        For Each l In lines
            _canvas.Document.AddEntity(l)
        Next
        ' The answer is registered before the command starts, because the name dialog opens as
        ' part of the command.
        Ui.Confirm(Of BlockNameDialog)("Common_OK", Sub(f) Ui.Find(Of TextBox)(f).Text = "ANGOLO")
        _canvas.ActivateCommand(New CreateBlockCommand(_canvas, lines))
        ' The message box appears only once the base point is injected, so its answer is set up
        ' after activation. created_ yields the caption of that box, which the assert compares
        ' with the localized caption.
        Dim created_ = Ui.AnswerMessageBox(DialogResult.OK)
        _canvas.InjectPoint(New PointF(0, 0))
        Assert.Equal(Loc.T("CreateBlockCommand_Caption_CreateBlock"), created_())

        Dim created = Blocks().Single()
        Assert.Equal("ANGOLO", created.BlockName)
        Assert.Equal(2, created.Definition.Entities.Count)
        ' Both source lines must have left the document: they are moved into the block definition,
        ' not copied.
        Assert.Empty(_canvas.Document.Entities.OfType(Of LineEntity)())

        Ui.Confirm(Of InsertBlockDialog)("Common_OK", Sub(f) Ui.Find(Of ListBox)(f).SelectedItem = "ANGOLO")
        _canvas.ActivateCommand(New InsertBlockCommand(_canvas))
        _canvas.InjectPoint(New PointF(500, 500))
        ' The base point (0,0) from the creation step became the first reference's insertion
        ' point, and the second reference sits where the point (500,500) was injected.
        Assert.Equal({New PointF(0, 0), New PointF(500, 500)}, Blocks().Select(Function(b) b.InsertionPoint))
        ' The inserted reference points to the same definition object, not to a copy, so editing
        ' one definition changes both.
        Assert.Same(created.Definition, Blocks()(1).Definition)
    End Sub

    <Fact>
    Public Sub Number_blocks_labels_each_clicked_block_in_turn()
        Dim def As New BlockDefinition("SEDIA")
        def.AddEntity(New LineEntity(New PointF(0, 0), New PointF(100, 0)))
        For Each x In {0, 1000}
            _canvas.Document.AddEntity(New BlockReference("SEDIA", New PointF(x, 0)) With {.Definition = def, .Layer = "Layout"})
        Next
        Ui.Confirm(Of NumberBlockOptionsDialog)("NumberBlockOptionsDialog_Button_Start")
        _canvas.ActivateCommand(New NumberBlockCommand(_canvas))
        ' Each pair first picks a block by a point on its line (x+50 lies within 0..100 of the
        ' block at x) and then places its label 200 higher.
        For Each x In {50, 1050}
            _canvas.InjectPoint(New PointF(x, 0))
            _canvas.InjectPoint(New PointF(x, 200))
        Next

        ' Attributes(3) holds the number each block received; two distinct values show the counter
        ' moved on between clicks.
        Dim labels = Blocks().Select(Function(b) b.Attributes(3)).ToList()
        Assert.NotEqual(labels(0), labels(1))
        ' Each block must own exactly one attached label, whose text matches its number attribute.
        Assert.All(Blocks(), Sub(b) Assert.Equal(b.Attributes(3), b.AttachedLabels.Single().TextContent))
    End Sub

    <Fact>
    Public Sub Populate_3D_blocks_places_each_articles_3D_file_once()
        Dim file3D = BlockFile(Path.Combine(UserFolder, "3d"), "B3D_FRY.dwg")
        Dim def As New BlockDefinition("B2D_FRY")
        def.AddEntity(New LineEntity(New PointF(0, 0), New PointF(600, 0)))
        ' Attributes(1) carries the path of the article's 3D drawing, which the command reads to
        ' find the file to place.
        _canvas.Document.AddEntity(New BlockReference("B2D_FRY", New PointF(2000, 1000)) With {.Definition = def, .Layer = "2D-WIRE", .Attributes = {"FRY-40", file3D, "", "", ""}})

        ' Running the command twice checks that a second run does not add a second 3D block for an
        ' article that already has one. Each run's message box is answered before it starts.
        For Each round In {1, 2}
            Ui.AnswerMessageBox(DialogResult.OK)
            _canvas.ActivateCommand(New Populate3DBlocksCommand(_canvas))
        Next

        ' The 3D block lands on 3D-WIRE at the 2D block's insertion point, so Single fails on both
        ' a missing and a doubled placement.
        Dim placed = Blocks().Where(Function(b) b.Layer = "3D-WIRE").Single()
        Assert.Equal(New PointF(2000, 1000), placed.InsertionPoint)
    End Sub

    <Fact>
    Public Sub An_executive_symbol_picked_from_its_folder_is_placed()
        Dim folder = Path.Combine(UserFolder, "simboli")
        BlockFile(folder, "PRESA.dwg")
        ' The selector lists the folder named by this setting, so the one file written above is
        ' item 0.
        AppSettings.SimboliEsecutiviBasePath = folder
        Ui.WhenShown(Of MiniCAD.Forms.SimboliEsecutiviSelectorForm)(
            Sub(f)
                Ui.Find(Of ListView)(f).Items(0).Selected = True
                Ui.Click(f, Loc.T("DwgFileBrowserForm_Btn_Select"))
            End Sub)
        _canvas.ActivateCommand(New InsertSimboloEsecutivoCommand(_canvas))
        _canvas.InjectPoint(New PointF(300, 300))
        ' The same point is given twice, and the insertion point is expected to be exactly that
        ' point.
        _canvas.InjectPoint(New PointF(300, 300))

        Dim symbol = Blocks().Single()
        Assert.Equal(New PointF(300, 300), symbol.InsertionPoint)
        ' The definition holds the one square polyline written by BlockFile.
        Assert.Single(symbol.Definition.Entities)
    End Sub

    <Fact>
    Public Sub Generate_table_lists_the_article_blocks_in_the_window()
        Dim def As New BlockDefinition("B2D_FRY-40")
        def.AddEntity(New LineEntity(New PointF(0, 0), New PointF(600, 0)))
        ' The blocks at x=100 and x=900 both lie inside the window from (0,0) to (2000,2000) given
        ' below.
        For Each x In {100, 900}
            _canvas.Document.AddEntity(New BlockReference("B2D_FRY-40", New PointF(x, 100)) With {.Definition = def, .Layer = "2D-WIRE", .Attributes = {"FRY-40", "", "", "P" & x, "Cucina"}})
        Next
        _canvas.ActivateCommand(New GenerateTabellaCommand(_canvas))
        _canvas.InjectPoint(New PointF(0, 0))
        ' The form handler is set after the first corner because the form opens only once the
        ' second corner closes the window.
        Ui.WhenShown(Of MiniCAD.Forms.TabellaGeneratorForm)(Sub(f) Ui.Click(f, Loc.T("TabellaGeneratorForm_Btn_InsertTable")))
        _canvas.InjectPoint(New PointF(2000, 2000))
        _canvas.InjectPoint(New PointF(5000, 0))

        ' The table is found as the block inserted at the third point, (5000,0), apart from the
        ' two article blocks.
        Dim table = Blocks().Single(Function(b) b.InsertionPoint = New PointF(5000, 0))
        ' The check is that some text of the table block contains the model "FRY-40" taken from
        ' Attributes(0).
        Dim texts = table.Definition.Entities.OfType(Of TextEntity)().Select(Function(t) t.TextContent).ToList()
        Assert.Contains(texts, Function(t) t.Contains("FRY-40"))
    End Sub

    <Fact>
    Public Sub Edit_block_draws_in_the_block_and_saves_it_in_the_blocks_own_coordinates()
        Dim def As New BlockDefinition("TAVOLO")
        def.AddEntity(New LineEntity(New PointF(0, 0), New PointF(100, 0)))
        Dim table As New BlockReference("TAVOLO", New PointF(1000, 1000)) With {.Definition = def, .Layer = "Layout"}
        _canvas.Document.AddEntity(table)

        Using editor As New MiniCAD.Forms.EditBloccoForm(table, _canvas)
            editor.Show()
            ' The edit form keeps its canvas in a private field, read here by name; renaming the
            ' field breaks this test.
            Dim inner = Ui.PrivateField(Of DrawingCanvas)(editor, "_editCanvas")
            inner.ActivateCommand(New DrawLineCommand(inner))
            ' The edit canvas shows the block in drawing coordinates, so the new line starts at
            ' the block's insertion point (1000,1000).
            inner.InjectPoint(New PointF(1000, 1000))
            inner.InjectPoint(New PointF(1000, 1050))
            ' Two entities means the block's own line plus the newly drawn one.
            Assert.Equal(2, inner.Document.Entities.Count)
            ' The Save and Close button is found by its localized text across all tool strips of
            ' the form.
            Ui.Descendants(Of ToolStrip)(editor).SelectMany(Function(t) t.Items.Cast(Of ToolStripItem)()).First(Function(i) i.Text = Loc.T("EditBloccoForm_Btn_SaveClose")).PerformClick()
        End Using

        Assert.Equal(2, def.Entities.Count)
        Dim added = DirectCast(def.Entities(1), LineEntity)
        ' On save the insertion point is subtracted: (1000,1000) becomes (0,0) and (1000,1050)
        ' becomes (0,50).
        Assert.Equal({New PointF(0, 0), New PointF(0, 50)}, {added.StartPoint, added.EndPoint})
    End Sub

    <Fact>
    Public Sub Move_sub_block_moves_a_socket_inside_its_parent_block()
        Dim socketDef As New BlockDefinition("PRESA")
        socketDef.AddEntity(New LineEntity(New PointF(0, 0), New PointF(10, 0)))
        ' The socket sits at (10,0) in the kitchen block's own coordinates, inside a parent
        ' inserted at (1000,1000).
        Dim socket As New BlockReference("PRESA", New PointF(10, 0)) With {.Definition = socketDef, .Layer = "Elettrico"}
        Dim kitchen As New BlockDefinition("CUCINA")
        kitchen.AddEntity(socket)
        _canvas.Document.AddEntity(New BlockReference("CUCINA", New PointF(1000, 1000)) With {.Definition = kitchen, .Layer = "Layout"})

        Ui.WhenShown(Of Form)(Sub(f)
                                  Ui.Find(Of ListBox)(f).SelectedIndex = 0
                                  Ui.Click(f, Loc.T("MoveSubBlockCommand_Button_Move"))
                              End Sub)
        _canvas.ActivateCommand(New MoveSubBlockCommand(_canvas))
        ' Clicking the parent's insertion point picks the kitchen block and opens the list of its
        ' sub-blocks, where index 0 is the socket.
        _canvas.InjectPoint(New PointF(1000, 1000))
        ' A second form, closed with Close, opens after the move is chosen, so its handler is set
        ' before the target point.
        Ui.WhenShown(Of Form)(Sub(f) Ui.Click(f, Loc.T("Common_Close")))
        _canvas.InjectPoint(New PointF(1100, 1200))

        ' The target is turned into parent coordinates, so (1100,1200) minus (1000,1000) gives
        ' (100,200). The socket's old (10,0) plays no part in the result.
        Assert.Equal(New PointF(100, 200), socket.InsertionPoint)
    End Sub

    <Fact>
    Public Sub Insert_new_article_places_the_drawing_file_and_names_its_model()
        Ui.UseAsOfferte(False)
        Dim file = BlockFile(Path.Combine(UserFolder, "nuovi"), "FORNO.dwg")
        ' The browser's tree starts at a fixed C:\ root, which Linux lacks: the file is listed and picked.
        Ui.WhenShown(Of MiniCAD.Forms.DwgFileBrowserForm)(Sub(f)
                                                              Dim list = Ui.Find(Of ListView)(f)
                                                              ' The item's Tag carries the full path, and the
                                                              ' browser takes the file from it.
                                                              list.Items.Add(New ListViewItem("FORNO.dwg") With {.Tag = file}).Selected = True
                                                              Ui.Click(f, Loc.T("DwgFileBrowserForm_Btn_Select"))
                                                          End Sub)
        _canvas.ActivateCommand(New InsertNewArticoloCommand(_canvas))
        _canvas.InjectPoint(New PointF(3000, 3000))
        ' The fields dialog opens after the insertion point, so its model box, found by private
        ' field name, is filled before the second point.
        Ui.Confirm(Of NewArticoloFieldsDialog)("Common_OK", Sub(f) Ui.PrivateField(Of TextBox)(f, "_txtModel").Text = "FORNO-10")
        _canvas.InjectPoint(New PointF(4000, 3000))

        Dim article = Blocks().Single()
        Assert.Equal(New PointF(3000, 3000), article.InsertionPoint)
        ' The model typed in the dialog becomes Attributes(0), and the article goes on the 2D-WIRE
        ' layer.
        Assert.Equal("FORNO-10", article.Attributes(0))
        Assert.Equal("2D-WIRE", article.Layer)
    End Sub
End Class
