Imports MiniCAD.Commands
Imports MiniCAD.Drawing
Imports MiniCAD.Entities

''' <summary>Selection and the modify commands on the canvas, fed their clicks as the mouse does.</summary>
Public Class ModifyTests
    Inherits IsolatedUserFolder

    ''' <summary>
    ''' A new instance, and with it a fresh canvas and line, is built for every test, so no test
    ''' sees entities or commands left by another.
    ''' </summary>
    Private ReadOnly _canvas As New DrawingCanvas()
    ''' <summary>
    ''' The line runs from (0,0) to (100,0); a click at (50,0) hits its midpoint, and (100,0) is its
    ''' end grip.
    ''' </summary>
    Private ReadOnly _line As New LineEntity(New PointF(0, 0), New PointF(100, 0)) With {.Layer = "Layout"}

    Public Sub New()
        _canvas.Document.AddEntity(_line)
    End Sub

    ''' <summary>
    ''' The command is read once, so if the press switches commands, the release still goes to the
    ''' command that got the press. The move comes first so a command that tracks the pointer sees
    ''' it at the point before the press.
    ''' </summary>
    Private Sub Mouse(button As MouseButtons, x As Single, y As Single, Optional release As Boolean = True)
        Dim cmd = _canvas.CurrentCommand
        Dim e As New MouseEventArgs(button, 1, 0, 0, 0)
        cmd.OnMouseMove(e, New PointF(x, y))
        cmd.OnMouseDown(e, New PointF(x, y))
        If release Then cmd.OnMouseUp(e, New PointF(x, y))
    End Sub

    ''' <summary>A left click (press and release) at a drawing point.</summary>
    Private Sub Click(x As Single, y As Single)
        Mouse(MouseButtons.Left, x, y)
    End Sub

    ''' <summary>
    ''' Each character goes to the current command as a key press and Return ends the entry; "10"
    ''' becomes '1', '0', Return.
    ''' </summary>
    Private Sub Type(text As String)
        For Each c In text
            _canvas.CurrentCommand.OnKeyPress(New KeyPressEventArgs(c))
        Next
        _canvas.CurrentCommand.OnKeyDown(New KeyEventArgs(Keys.Return))
    End Sub

    ''' <summary>
    ''' These are in document order, so Lines()(1) is the first line added after the original, such
    ''' as a copy.
    ''' </summary>
    Private Function Lines() As List(Of LineEntity)
        Return _canvas.Document.Entities.OfType(Of LineEntity)().ToList()
    End Function

    <Fact>
    Public Sub Select_by_click_and_by_window_then_erase()
        Dim other As New LineEntity(New PointF(0, 500), New PointF(100, 500)) With {.Layer = "Layout"}
        _canvas.Document.AddEntity(other)

        Click(50, 0)
        Assert.Equal({_line}, _canvas.SelectedEntities)
        ' The press at one corner is not released here; the release goes straight to OnMouseUp at
        ' the far corner. Calling Mouse for it would also send a move and a press there. The
        ' window from (-3000,-3000) to (3000,3000) covers both lines, at y=0 and y=500.
        Mouse(MouseButtons.Left, -3000, -3000, release:=False)
        _canvas.CurrentCommand.OnMouseUp(New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0), New PointF(3000, 3000))
        Assert.Equal(2, _canvas.SelectedEntities.Count)

        ' ToList hands the command a list of its own rather than the canvas's selection. The erase
        ' runs as it is activated, with no clicks, as the next assert shows.
        _canvas.ActivateCommand(New EraseCommand(_canvas, _canvas.SelectedEntities.ToList()))
        Assert.Empty(_canvas.Document.Entities)

        ' A text stands above its insertion point, so a window around that band picks it.
        Dim label As New TextEntity(New PointF(0, 500), "Cucina", 100) With {.Layer = "Layout"}
        _canvas.Document.AddEntity(label)
        ' The window from (-10,490) to (1000,650) holds the insertion point at y=500 and the band
        ' above it.
        Mouse(MouseButtons.Left, -10, 490, release:=False)
        _canvas.CurrentCommand.OnMouseUp(New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0), New PointF(1000, 650))
        Assert.Equal({label}, _canvas.SelectedEntities)
    End Sub

    <Fact>
    Public Sub Copy_rotate_and_scale_the_picked_line()
        _canvas.ActivateCommand(New CopyCommand(_canvas))
        ' The second click sets the displacement from the pick point: (50,0) to (50,200) is
        ' (0,200), so the copy lies from (0,200) to (100,200).
        Click(50, 0)
        Click(50, 200)
        Assert.Equal({New PointF(0, 200), New PointF(100, 200)}, {Lines()(1).StartPoint, Lines()(1).EndPoint})

        _canvas.ActivateCommand(New RotateCommand(_canvas))
        Click(50, 0)
        ' The right click ends the selection; the next two clicks give the base point and the
        ' direction. Base (0,0) toward (0,100) is 90°, so the end (100,0) turns to (0,100),
        ' checked to three decimals because of the trigonometry.
        Mouse(MouseButtons.Right, 50, 0)
        Click(0, 0)
        Click(0, 100)
        Assert.Equal(0.0F, _line.EndPoint.X, 3)
        Assert.Equal(100.0F, _line.EndPoint.Y, 3)

        _canvas.ActivateCommand(New ScaleCommand(_canvas))
        ' The line now runs from (0,0) to (0,100), so (0,50) picks it; the base is (0,0). Factor 2
        ' sends the end from (0,100) to (0,200).
        Click(0, 50)
        Mouse(MouseButtons.Right, 0, 50)
        Click(0, 0)
        ' A click on the base point itself (factor 0) is refused; a typed factor still applies.
        Click(0, 0)
        Type("2")
        Assert.Equal(200.0F, _line.EndPoint.Y, 3)
    End Sub

    <Fact>
    Public Sub Stretch_and_grip_move_an_end_of_the_line()
        _canvas.ActivateCommand(New StretchCommand(_canvas))
        ' After the pick, (100,0) to (150,0) is a move of 50 along x, so only the end goes from
        ' (100,0) to (150,0).
        Click(50, 0)
        Click(100, 0)
        Click(150, 0)
        Assert.Equal(New PointF(150, 0), _line.EndPoint)

        ' Back in the select command, the end grip of the selected line extends it along its direction.
        _canvas.CurrentCommand.Cancel()
        Click(50, 0)
        ' The first click selects the line; the second lands on its end grip at (150,0) and starts
        ' the grip command.
        Click(150, 0)
        Assert.IsType(Of GripExtendCommand)(_canvas.CurrentCommand)
        ' Only the part of the move along the line's direction counts: (300,40) projected on the x
        ' axis is (300,0).
        Click(300, 40)
        Assert.Equal(New PointF(300, 0), _line.EndPoint)
    End Sub

    <Fact>
    Public Sub Mirror_keeps_the_original_and_offset_adds_a_parallel()
        _canvas.ActivateCommand(New MirrorCommand(_canvas))
        Click(50, 0)
        Mouse(MouseButtons.Right, 50, 0)
        Click(0, 50)
        ' The answer is set up before the click that raises the question. No keeps the original,
        ' and the returned function gives the caption of the box that was shown.
        Dim keep = Ui.AnswerMessageBox(DialogResult.No)
        ' The axis from (0,50) to (100,50) is the line y=50, so (0,0)-(100,0) is mirrored to
        ' (0,100)-(100,100).
        Click(100, 50)
        Assert.Equal(Localization.Loc.T("MirrorCommand_Caption_Mirror"), keep())
        Assert.Equal({New PointF(0, 0), New PointF(0, 100)}, Lines().Select(Function(l) l.StartPoint))

        ' Offset once to each side of the line: the copy goes to the pointer's side.
        For Each side In {30, -30}
            _canvas.ActivateCommand(New OffsetCommand(_canvas))
            Click(50, 0)
            Mouse(MouseButtons.Right, 50, 0)
            Click(50, side)
            ' Lines build up over both rounds, so the copy is sought with Contains rather than by
            ' position. With the pointer at y=30 or y=-30, the parallel lies on that side at that
            ' distance.
            Assert.Contains(Lines(), Function(l) l.StartPoint = New PointF(0, side) AndAlso l.EndPoint = New PointF(100, side))
        Next
    End Sub

    <Fact>
    Public Sub Fillet_joins_two_lines_with_an_arc_of_the_typed_radius()
        ' This vertical line meets the original at its end (100,0), forming a right angle.
        _canvas.Document.AddEntity(New LineEntity(New PointF(100, 0), New PointF(100, 100)) With {.Layer = "Layout"})
        _canvas.ActivateCommand(New FilletCommand(_canvas))
        Click(50, 0)
        Click(100, 50)
        ' With a right angle, each tangent point lies the radius away from the corner: 10 back
        ' from (100,0) is (90,0), which trims the original line's end.
        Type("10")

        Assert.Equal(10.0, _canvas.Document.Entities.OfType(Of ArcEntity)().Single().Radius, 3)
        Assert.Equal(New PointF(90, 0), _line.EndPoint)
    End Sub

    <Fact>
    Public Sub Explode_frees_the_block_entities_and_measure_reports_the_distance()
        Dim def As New BlockDefinition("TAVOLO")
        def.AddEntity(New LineEntity(New PointF(0, 0), New PointF(10, 0)))
        def.AddEntity(New LineEntity(New PointF(0, 0), New PointF(0, 10)))
        _canvas.Document.AddBlock(def)
        ' The reference carries its definition directly, so the explode does not have to look the
        ' block up by name.
        Dim table As New BlockReference("TAVOLO", New PointF(1000, 1000)) With {.Definition = def, .Layer = "Layout"}
        _canvas.Document.AddEntity(table)

        _canvas.ActivateCommand(New ExplodeCommand(_canvas, New List(Of EntityBase) From {table}))
        Assert.Empty(_canvas.Document.Entities.OfType(Of BlockReference)())
        ' Exploding places the definition's lines at the insertion point: (0,0)-(10,0) becomes
        ' (1000,1000)-(1010,1000).
        Assert.Contains(Lines(), Function(l) l.StartPoint = New PointF(1000, 1000) AndAlso l.EndPoint = New PointF(1010, 1000))

        _canvas.ActivateCommand(New MeasureCommand(_canvas))
        Click(0, 0)
        ' The two points are 500 apart (a 300-400-500 triangle), shown as "50.00 cm".
        Click(300, 400)
        ' The result text is a private field, so it is read by reflection.
        Dim result = _canvas.CurrentCommand.GetType().GetField("_resultText", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(_canvas.CurrentCommand)
        Assert.Equal("50.00 cm", CStr(result))
    End Sub
End Class
