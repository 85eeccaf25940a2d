' Reads a DWG file through DwgImporter into a scratch document, turns its drawing into a new block
' in the current document, and lets the user place one reference of it. Activate does all the
' loading: it picks the file, falls back to the model-space block's entities when the top-level
' list is empty, copies the file's other named blocks, recentres far-off geometry and clones each
' entity into a uniquely named BlockDefinition. State 1 then enables mouse tracking, the R, plus
' and minus keys that adjust rotation and scale, and the preview. The first left click adds one
' reference and finishes. Any exception in loading or placement shows a message and cancels.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports MiniCAD.Drawing
Imports MiniCAD.Entities
Imports MiniCAD.DXF
Imports MiniCAD.Localization

Namespace MiniCAD.Commands
Public Class InsertDwgAsBlockCommand
    Inherits CommandBase

    ''' <summary>
    ''' Activate resets these, and the keys in OnKeyDown change them during placement.
    ''' </summary>
    Public Property ScaleX As Double = 1.0
    Public Property ScaleY As Double = 1.0
    Public Property RotationDeg As Double = 0

    Private _block As BlockDefinition = Nothing
    Private _currentPt As PointF
    Private _state As Integer = 0

    Public Sub New(ByVal canvas As DrawingCanvas)
        MyBase.New(canvas)
    End Sub

    Public Overrides Sub Activate()
        MyBase.Activate()
        ' The reset makes a reused command instance start from defaults, with no block left from
        ' an earlier run.
        _state = 0 : _block = Nothing : ScaleX = 1.0 : ScaleY = 1.0 : RotationDeg = 0
        Try
            Dim fileName As String
            Using ofd As New OpenFileDialog() With {.Filter = Loc.T("InsertDwgAsBlockCommand_FileDialog_Filter"), .Title = Loc.T("InsertDwgAsBlockCommand_FileDialog_Title")}

                ' Closing the file dialog without OK cancels before anything is imported.
                If ofd.ShowDialog() <> DialogResult.OK Then [Cancel]() : Return

                fileName = ofd.FileName
            End Using
            ' Importing into a separate DrawingDocument leaves the current document untouched
            ' until blocks are added below.
            Dim tempDoc As New DrawingDocument()
            ' 3D öğe atlamasını önlemek için 3D desteğini etkinleştir
            Dim importer As New DwgImporter() With {.Allow3DEntities = True}

            ' A False result cancels without a message; exceptions from the importer reach the
            ' Catch instead.
            Dim importSuccess As Boolean = importer.Import(fileName, tempDoc, Nothing)


            If Not importSuccess Then [Cancel]() : Return

            Dim entities As List(Of EntityBase) = tempDoc.Entities

            ' When the top-level list is empty, geometry is taken from the "*Model_Space" block,
            ' matched case-insensitively.
            If entities.Count = 0 Then
                For Each kvp As KeyValuePair(Of String, BlockDefinition) In tempDoc.Blocks
                    If kvp.Key.Equals("*Model_Space", StringComparison.OrdinalIgnoreCase) Then
                        entities = kvp.Value.Entities : Exit For
                    End If
                Next
            End If

            If entities.Count = 0 Then
                MessageBox.Show(Loc.T("InsertDwgAsBlockCommand_Msg_NoImportableEntities"), Loc.T("InsertDwgAsBlockCommand_Caption_InsertDwg"), MessageBoxButtons.OK, MessageBoxIcon.Warning) : [Cancel]() : Return
            End If

            For Each kvp As KeyValuePair(Of String, BlockDefinition) In tempDoc.Blocks
                ' The file's named blocks are added so nested references can resolve; the two
                ' space blocks are skipped, and a name already in the document keeps its existing
                ' definition.
                If Not kvp.Key.Equals("*Model_Space", StringComparison.OrdinalIgnoreCase) AndAlso Not kvp.Key.Equals("*Paper_Space", StringComparison.OrdinalIgnoreCase) AndAlso Not Document.Blocks.ContainsKey(kvp.Key) Then Document.AddBlock(kvp.Value) : System.Windows.Forms.Application.DoEvents()
            Next

            ' The name comes from the file name, with a suffix if that name is already taken.
            Dim blockName As String = UniqueBlockName(System.IO.Path.GetFileNameWithoutExtension(fileName))
            Dim insertionBase As PointF = tempDoc.InsertionBase
            Dim moveOffset As New PointF(0, 0)

            Dim bboxCenter As PointF = CalcBoundingCenter(entities)
            ' Recentring happens only when the centre lies beyond 50000 on either axis. Example: a
            ' centre at (120000, 30000) moves each clone by (-120000, -30000), and a base of (0,
            ' 0) becomes (-120000, -30000), keeping its position relative to the geometry.
            If Math.Abs(bboxCenter.X) > 50000 OrElse Math.Abs(bboxCenter.Y) > 50000 Then moveOffset = bboxCenter : insertionBase = New PointF(insertionBase.X - moveOffset.X, insertionBase.Y - moveOffset.Y)

            Dim blockDef As New BlockDefinition(blockName) With {.BasePoint = insertionBase}

            For Each ent As EntityBase In entities
                ' Moves and definition links are applied to the clone, not to the scratch
                ' document's entity.
                Dim clone As EntityBase = ent.Clone()
                If moveOffset.X <> 0 OrElse moveOffset.Y <> 0 Then clone.Move(-moveOffset.X, -moveOffset.Y)
                If TypeOf clone Is BlockReference Then
                    Dim br As BlockReference = CType(clone, BlockReference)
                    ' An unlinked nested reference is resolved first from the file's blocks, then
                    ' from the current document; if neither has the name, it stays Nothing.
                    If br.Definition Is Nothing Then
                        Dim bn As String = br.BlockName
                        If tempDoc.Blocks.ContainsKey(bn) Then
                            br.Definition = tempDoc.Blocks(bn)
                        ElseIf Document.Blocks.ContainsKey(bn) Then
                            br.Definition = Document.Blocks(bn)
                        End If
                    End If
                End If
                blockDef.AddEntity(clone) : System.Windows.Forms.Application.DoEvents()
            Next

            Document.AddBlock(blockDef)
            _block = blockDef

            ' Until the mouse moves, the preview sits at the world point under the canvas centre.
            _currentPt = _canvas.Viewport.ScreenToWorld(_canvas.Width / 2.0, _canvas.Height / 2.0)
            _state = 1

            SetPrompt(Loc.T("InsertDwgAsBlockCommand_Prompt_Insert", blockName, entities.Count))
            _canvas.InvalidateScene()

        Catch ex As Exception
            MessageBox.Show(Loc.T("InsertDwgAsBlockCommand_Msg_ErrorFormat", ex.Message), Loc.T("InsertDwgAsBlockCommand_Caption_InsertDwg"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            [Cancel]()
        End Try
    End Sub

    Public Overrides Sub OnMouseMove(ByVal e As MouseEventArgs, ByVal worldPt As PointF)
        If _state <> 1 Then Return
        _currentPt = worldPt : _canvas.Invalidate()
    End Sub

    Public Overrides Sub OnMouseDown(ByVal e As MouseEventArgs, ByVal worldPt As PointF)
        ' Only a left click in state 1 places the block.
        If _state <> 1 OrElse e.Button <> MouseButtons.Left Then Return
        Try
            ' 2D-WIRE layer'ının mevcut olduğundan emin ol
            Document.EnsureLayer("2D-WIRE")

            ' The reference uses the rotation and scales as last adjusted by the keys.
            Dim br As New BlockReference(_block.Name, worldPt) : br.ScaleX = ScaleX : br.ScaleY = ScaleY : br.RotationDeg = RotationDeg : br.Definition = _block : br.Layer = "2D-WIRE"
            ' One reference per activation: placing it ends the command.
            Document.AddEntity(br) : _canvas.InvalidateScene() : [Finish]()
        Catch ex As Exception
            MessageBox.Show(Loc.T("InsertDwgAsBlockCommand_Msg_ErrorFormat", ex.Message), Loc.T("InsertDwgAsBlockCommand_Caption_InsertDwg"), MessageBoxButtons.OK, MessageBoxIcon.Error) : [Cancel]()
        End Try
    End Sub

    Public Overrides Sub OnMouseUp(ByVal e As MouseEventArgs, ByVal worldPt As PointF)
    End Sub

    Public Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        If e.KeyCode = Keys.Escape Then [Cancel]() : Return
        ' R adds 15 degrees and wraps, so 345 becomes 360 Mod 360 = 0.
        If e.KeyCode = Keys.R Then RotationDeg = (RotationDeg + 15.0) Mod 360.0 : _canvas.Invalidate()
        ' Both scales change together in 0.1 steps, capped at 100 here and floored at 0.1 below;
        ' for example, 0.15 minus 0.1 clamps to 0.1.
        If e.KeyCode = Keys.Add OrElse e.KeyCode = Keys.Oemplus Then Me.ScaleX = Math.Min(Me.ScaleX + 0.1, 100.0) : Me.ScaleY = Math.Min(Me.ScaleY + 0.1, 100.0) : _canvas.Invalidate()
        If e.KeyCode = Keys.Subtract OrElse e.KeyCode = Keys.OemMinus Then Me.ScaleX = Math.Max(Me.ScaleX - 0.1, 0.1) : Me.ScaleY = Math.Max(Me.ScaleY - 0.1, 0.1) : _canvas.Invalidate()
    End Sub

    Public Overrides Sub DrawPreview(ByVal g As Graphics, ByVal vp As Viewport)
        If _state <> 1 OrElse _block Is Nothing Then Return
        ' Screen positions of the block's base point and the cursor, used as the pivot pair for
        ' the transform below.
        Dim basePt As PointF = vp.WorldToScreen(_block.BasePoint)
        Dim targetPt As PointF = vp.WorldToScreen(_currentPt)
        ' Saving the graphics state keeps the transforms out of later drawing, and the Finally
        ' restores it even if drawing throws.
        Dim state As GraphicsState = g.Save()

        Try
            ' The block's base point goes under the cursor, turned and scaled as the placed
            ' reference will be (screen Y grows downward, so the turn is negated).
            g.TranslateTransform(targetPt.X, targetPt.Y) : g.RotateTransform(CSng(-RotationDeg)) : g.ScaleTransform(CSng(ScaleX), CSng(ScaleY)) : g.TranslateTransform(-basePt.X, -basePt.Y)
            For Each ent As EntityBase In _block.Entities
                ' Errors from a single entity are swallowed so the rest of the preview still
                ' draws.
                Try
                    ent.Draw(g, vp)
                Catch ex As Exception
                End Try
            Next
        Finally
            g.Restore(state)
        End Try

        ' The box of a reference placed here now, with its rotation and scale.
        Dim bbox As RectangleF? = New BlockReference(_block.Name, _currentPt) With {.ScaleX = ScaleX, .ScaleY = ScaleY, .RotationDeg = RotationDeg, .Definition = _block}.GetBoundingBox()

        If bbox.HasValue Then
            Dim b As RectangleF = bbox.Value
            ' Converting the corners to screen space can swap top and bottom, so Min and Abs
            ' rebuild a rectangle with a positive size.
            Dim p1 As PointF = vp.WorldToScreen(b.Left, b.Top)
            Dim p2 As PointF = vp.WorldToScreen(b.Right, b.Bottom)
            Dim r As New RectangleF(Math.Min(p1.X, p2.X), Math.Min(p1.Y, p2.Y), Math.Abs(p2.X - p1.X), Math.Abs(p2.Y - p1.Y))

            Using pen As New Pen(Color.Cyan, 1.0F)
                pen.DashStyle = DashStyle.Dot : g.DrawRectangle(pen, r.X, r.Y, r.Width, r.Height)
            End Using
        End If

        ' The crosshair has 12-pixel arms at the cursor, the same size at any zoom.
        Using pen As New Pen(Color.Cyan, 1.0F)
            Dim sz As Single = 12.0F : g.DrawLine(pen, targetPt.X - sz, targetPt.Y, targetPt.X + sz, targetPt.Y) : g.DrawLine(pen, targetPt.X, targetPt.Y - sz, targetPt.X, targetPt.Y + sz)
        End Using
    End Sub

    Public Overrides Sub Cancel()
        ' Clearing the block stops the preview; the BlockDefinition added in Activate stays in the
        ' document.
        _state = 0 : _block = Nothing : _canvas.Invalidate() : MyBase.Cancel()
    End Sub

    ''' <summary>
    ''' Tries baseName, then baseName_1, baseName_2 and so on, and returns the first name that is
    ''' free; if "plan" and "plan_1" exist, the result is "plan_2".
    ''' </summary>
    Private Function UniqueBlockName(ByVal baseName As String) As String
        If Not Document.Blocks.ContainsKey(baseName) Then Return baseName
        Dim i As Integer = 1
        Do
            Dim cand As String = baseName & "_" & i.ToString()
            If Not Document.Blocks.ContainsKey(cand) Then Return cand
            i += 1
        Loop
    End Function

    ''' <summary>
    ''' Returns the centre of the union of the entities' boxes, or (0, 0) when none has a box, which
    ''' never triggers recentring.
    ''' </summary>
    Private Shared Function CalcBoundingCenter(ByVal entities As List(Of EntityBase)) As PointF
        Dim bbox As RectangleF? = CalcBoundingRect(entities)
        If bbox.HasValue Then Return New PointF(bbox.Value.X + bbox.Value.Width / 2.0F, bbox.Value.Y + bbox.Value.Height / 2.0F)
        Return New PointF(0, 0)
    End Function

    Private Shared Function CalcBoundingRect(ByVal entities As List(Of EntityBase)) As RectangleF?
        Dim result As RectangleF? = Nothing
        For Each ent As EntityBase In entities
            ' The union starts from Nothing and grows with each box that the entities return.
            result = EntityBase.UnionBounds(result, ent.GetBoundingBox())
        Next
        Return result
    End Function
End Class
End Namespace
