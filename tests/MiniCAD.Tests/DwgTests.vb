Imports MiniCAD.Drawing
Imports MiniCAD.DXF
Imports MiniCAD.Entities
Imports MiniCAD.Localization

''' <summary>DWG files go through the ODA File Converter stand-in (stubs/ODA, found through ProgramW6432).</summary>
Public Class DwgTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own folder under the temp path, named with a 32-digit GUID
    ''' without dashes, so runs do not share files.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "minicad-dwg-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(_dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete removes everything a test copied or wrote into the folder; xUnit
        ' disposes the instance after each test.
        Directory.Delete(_dir, True)
    End Sub

    <Fact>
    Public Sub A_real_dwg_opens_with_its_layers_on_and_its_entities_in_place()
        Dim dwg = Path.Combine(_dir, "entities-2d.dwg")
        ' The importer works on a copy in the test folder, so the file under Data is not touched.
        File.Copy(Path.Combine(Ui.RepoRoot(), "tests", "MiniCAD.Tests", "Data", "entities-2d.dwg"), dwg)
        Dim opened As New DrawingDocument()

        Assert.True(New DwgImporter().Import(dwg, opened, Nothing))

        Dim line = opened.Entities.OfType(Of LineEntity)().Single()
        Assert.Equal({New PointF(2, 3), New PointF(3, 4)}, {line.StartPoint, line.EndPoint})
        Assert.Equal(New PointF(3, 1), opened.Entities.OfType(Of CircleEntity)().Single().Center)
        Assert.True(opened.Layers("0").IsVisible)
        Assert.True(opened.Layers("Defpoints").IsVisible)
        ' Every entity's layer, not just the two named ones, must be present and visible after
        ' import.
        Assert.All(opened.Entities, Sub(e) Assert.True(opened.Layers(e.Layer).IsVisible))
    End Sub

    <Fact>
    Public Sub A_title_block_picked_from_its_folder_is_placed_in_the_drawing()
        Dim folder = Path.Combine(_dir, "cartigli")
        Ui.WriteDwg(Path.Combine(folder, "A3.dwg"), New LineEntity(New PointF(0, 0), New PointF(420, 0)), New LineEntity(New PointF(420, 0), New PointF(420, 297)))
        ' The selector lists the folder that A3.dwg was just written to.
        AppSettings.CartigliBasePath = folder

        Dim canvas As New DrawingCanvas()
        Dim cmd As New MiniCAD.Commands.InsertCartiglioCommand(canvas)
        Ui.WhenShown(Of MiniCAD.Forms.CartiglioSelectorForm)(
            Sub(f)
                Dim list = Ui.Find(Of ListView)(f)
                list.Items(0).Selected = True
                Ui.Click(f, Loc.T("DwgFileBrowserForm_Btn_Select"))
            End Sub)
        canvas.ActivateCommand(cmd)
        Dim click As New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)
        cmd.OnMouseDown(click, New PointF(1000, 500))
        ' Two presses at the same point; afterwards exactly one BlockReference must sit there,
        ' holding both lines of A3.dwg.
        cmd.OnMouseDown(click, New PointF(1000, 500))

        Dim placed = canvas.Document.Entities.OfType(Of BlockReference)().Single()
        Assert.Equal(New PointF(1000, 500), placed.InsertionPoint)
        Assert.Equal(2, placed.Definition.Entities.Count)
    End Sub

    <Fact>
    Public Sub A_dwg_the_converter_cannot_read_gives_the_importers_message()
        Dim dwg = Path.Combine(_dir, "rotto.dwg")
        ' The file starts like a DWG version marker but is followed by 200 filler characters, so
        ' the importer cannot read it.
        File.WriteAllText(dwg, "AC1032" & New String("x"c, 200))
        ' The answer is arranged before Import because the box appears during that call; message()
        ' is read after it returns.
        Dim message = Ui.AnswerMessageBox(DialogResult.OK)

        Assert.False(New DwgImporter().Import(dwg, New DrawingDocument(), Nothing))
        Assert.Equal(Loc.T("DwgImporter_Title_ImportDwg"), message())
    End Sub
End Class
