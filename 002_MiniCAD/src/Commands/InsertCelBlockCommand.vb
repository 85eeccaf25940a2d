' Lets the user pick a drawing file, imports it into a throwaway document, lists its named blocks
' in CelSelectorForm and then places the chosen block with a single left click. Activate does all
' the dialog work. On success it copies the file's block definitions into the current document and
' sets _state to 1. Only in that state do mouse moves update the preview point and a left click
' create the BlockReference. R, plus and minus change rotation and scale while waiting,
' DrawPreview shows the result, and Escape or any failure goes through Cancel.
Imports System.Drawing.Drawing2D
Imports MiniCAD.Entities
Imports MiniCAD.Drawing
Imports MiniCAD.Forms

Namespace MiniCAD.Commands

    ''' <summary>
    ''' Dialog di selezione file → CelSelectorForm → inserimento blocco con click.
    '''
    ''' Comandi tastiera:
    '''   R / r     → ruota di 15°
    '''   +         → scala +0.1 (max 100)
    '''   -         → scala -0.1 (min 0.1)
    ''' </summary>
    Public Class InsertCelBlockCommand
        Inherits CommandBase

        ' ── parametri posizione / trasformazione corrente ─────────────────────────
        Public Property ScaleX As Double = 1.0
        ''' <summary>
        ''' The keys always change ScaleX and ScaleY together. All three values are copied onto the
        ''' reference at click time and reset to their defaults on each Activate.
        ''' </summary>
        Public Property ScaleY As Double = 1.0
        Public Property RotationDeg As Double = 0.0

        ' ── stato interno ─────────────────────────────────────────────────────────
        Private _block As BlockDefinition = Nothing
        ''' <summary>
        ''' Kept in world coordinates and used only by DrawPreview; the click inserts at the click's
        ''' own world point.
        ''' </summary>
        Private _currentPt As PointF
        ''' <summary>
        ''' Only state 1 enables the preview, mouse handling and placement, and Cancel sets it back
        ''' to 0.
        ''' </summary>
        Private _state As Integer = 0 ' 0=idle, 1=attesa click

        Public Sub New(canvas As DrawingCanvas)
            MyBase.New(canvas)
        End Sub

        ' ── Activate: dialog + import + selezione blocco ──────────────────────────
        Public Overrides Sub Activate()
            MyBase.Activate()

            ' Everything is reset first, so a second run starts from rotation 0 and scale 1
            ' instead of the previous insertion's values.
            _state = 0
            _block = Nothing
            ScaleX = 1.0
            ScaleY = 1.0
            RotationDeg = 0.0

            Dim dwgPath As String
            Try
                Using dlg As New OpenFileDialog()
                    dlg.Filter = Localization.Loc.T("InsertCelBlockCommand_FileDialog_Filter")
                    dlg.Title = Localization.Loc.T("InsertCelBlockCommand_FileDialog_Title")
                    If dlg.ShowDialog() <> DialogResult.OK Then
                        Cancel() : Return
                    End If
                    dwgPath = dlg.FileName
                End Using

                ' The file is read into a separate DrawingDocument, so nothing reaches the current
                ' drawing unless the user actually confirms a block.
                Dim tempDoc As New DrawingDocument()
                Dim importer As New DXF.DwgImporter With {.Allow3DEntities = True}
                If Not importer.ImportDgn(dwgPath, tempDoc, Nothing) Then
                    Cancel() : Return
                End If

                Dim cells As New List(Of BlockDefinition)()
                ' Names starting with "*" are kept out of the list offered to the user, and the
                ' rest are sorted alphabetically without regard to case.
                For Each kv In tempDoc.Blocks
                    If Not kv.Key.StartsWith("*") Then cells.Add(kv.Value)
                Next
                cells.Sort(Function(a, b) String.Compare(a.Name, b.Name, StringComparison.OrdinalIgnoreCase))

                If cells.Count = 0 Then
                    MessageBox.Show(Localization.Loc.T("InsertCelBlockCommand_Msg_NoImportableCells"),
                                    Localization.Loc.T("InsertCelBlockCommand_FileDialog_Title"),
                                    MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Cancel() : Return
                End If

                Dim chosen As BlockDefinition = Nothing
                Using selForm As New CelSelectorForm(cells)
                    If selForm.ShowDialog() <> DialogResult.OK OrElse selForm.SelectedBlock Is Nothing Then
                        Cancel() : Return
                    End If
                    chosen = selForm.SelectedBlock
                End Using

                ' Every definition except the two space blocks is copied, including other "*"
                ' names. A name already present in the current document keeps its existing
                ' definition, and the imported one is dropped.
                For Each kv In tempDoc.Blocks
                    If kv.Key <> "*Model_Space" AndAlso kv.Key <> "*Paper_Space" Then
                        If Not Document.Blocks.ContainsKey(kv.Key) Then
                            Document.AddBlock(kv.Value)
                        End If
                    End If
                Next
                ' The loop matches by dictionary key, while this check uses the block's Name. The
                ' next line takes the document's entry, which may be an older definition with the
                ' same name rather than the imported one.
                If Not Document.Blocks.ContainsKey(chosen.Name) Then
                    Document.AddBlock(chosen)
                End If
                _block = Document.Blocks(chosen.Name)

                ' Starting at the canvas centre gives DrawPreview a position before the first
                ' mouse move arrives.
                _currentPt = _canvas.Viewport.ScreenToWorld(_canvas.Width / 2, _canvas.Height / 2)
                _state = 1
                SetPrompt(Localization.Loc.T("InsertCelBlockCommand_Prompt_Insert", _block.Name, _block.Entities.Count))
                _canvas.InvalidateScene()

            Catch ex As Exception
                MessageBox.Show(Localization.Loc.T("InsertCelBlockCommand_Msg_ErrorFormat", ex.Message),
                                Localization.Loc.T("InsertCelBlockCommand_FileDialog_Title"),
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
                Cancel()
            End Try
        End Sub

        ' ── interazione mouse ─────────────────────────────────────────────────────

        Public Overrides Sub OnMouseMove(e As MouseEventArgs, worldPt As PointF)
            If _state = 1 Then
                _currentPt = worldPt
                _canvas.Invalidate()
            End If
        End Sub

        Public Overrides Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF)
            ' Only a left click in the waiting state inserts. The layer is created if needed
            ' before the reference is added, and Finish ends the command after this single
            ' insertion.
            If _state = 1 AndAlso e.Button = MouseButtons.Left Then
                Try
                    Document.EnsureLayer("2D-WIRE")

                    Dim bref As New BlockReference(_block.Name, worldPt)
                    bref.ScaleX = ScaleX
                    bref.ScaleY = ScaleY
                    bref.RotationDeg = RotationDeg
                    bref.Definition = _block
                    bref.Layer = "2D-WIRE"

                    Document.AddEntity(bref)
                    _canvas.InvalidateScene()
                    Finish()
                Catch ex As Exception
                    MessageBox.Show(Localization.Loc.T("InsertCelBlockCommand_Msg_ErrorFormat", ex.Message),
                                    Localization.Loc.T("InsertCelBlockCommand_Caption_InsertCell"),
                                    MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Cancel()
                End Try
            End If
        End Sub

        Public Overrides Sub OnMouseUp(e As MouseEventArgs, worldPt As PointF)
        End Sub

        Public Overrides Sub OnKeyDown(e As KeyEventArgs)
            Select Case e.KeyCode
                Case Keys.Escape
                    Cancel()
                Case Keys.R
                    ' Rotation wraps at 360, so 345 plus 15 gives 0 rather than 360.
                    RotationDeg = (RotationDeg + 15) Mod 360
                    _canvas.Invalidate()
                Case Keys.Add, Keys.Oemplus
                    ' Scale moves in steps of 0.1, clamped to 0.1..100. The steps are
                    ' floating-point sums, so three steps from 1.0 may not give exactly 1.3.
                    ScaleX = Math.Min(ScaleX + 0.1, 100)
                    ScaleY = Math.Min(ScaleY + 0.1, 100)
                    _canvas.Invalidate()
                Case Keys.Subtract, Keys.OemMinus
                    ScaleX = Math.Max(ScaleX - 0.1, 0.1)
                    ScaleY = Math.Max(ScaleY - 0.1, 0.1)
                    _canvas.Invalidate()
            End Select
        End Sub

        ' ── preview ───────────────────────────────────────────────────────────────

        Public Overrides Sub DrawPreview(g As Graphics, vp As Viewport)
            If _state <> 1 OrElse _block Is Nothing Then Return

            Dim basePx = vp.WorldToScreen(_block.BasePoint)
            Dim cursorPx = vp.WorldToScreen(_currentPt)
            ' With a Y-flipping viewport a world rotation turns the opposite way on screen.
            Dim flipY = vp.WorldToScreen(_block.BasePoint.X, _block.BasePoint.Y + 1.0F).Y < basePx.Y

            ' GDI+ applies these calls to drawn points in reverse order: the base point is moved
            ' to the origin, then scaled, then rotated, and finally moved onto the cursor. With
            ' the base at screen (100, 50), the cursor at (300, 200) and scale 2, a vertex at
            ' (110, 50) lands at (320, 200).
            Dim gs = g.Save()
            Try
                g.TranslateTransform(cursorPx.X, cursorPx.Y)
                g.RotateTransform(CSng(If(flipY, -RotationDeg, RotationDeg)))
                g.ScaleTransform(CSng(ScaleX), CSng(ScaleY))
                g.TranslateTransform(-basePx.X, -basePx.Y)
                For Each ent In _block.Entities
                    ' A failing entity is skipped silently, so the rest of the block still
                    ' previews.
                    Try : ent.Draw(g, vp) : Catch : End Try
                Next
            Finally
                ' Restored before the box and crosshair, so those are drawn without the
                ' transform.
                g.Restore(gs)
            End Try

            ' The dotted box is the definition's untransformed bounds, shifted so the base point
            ' sits on the cursor and then converted to screen. Min and Abs keep the rectangle
            ' valid whichever way the viewport orients Y.
            Dim bbox = _block.GetBoundingBox()
            If bbox.HasValue Then
                Dim bb = bbox.Value
                Dim sTL = vp.WorldToScreen(CSng(_currentPt.X + bb.Left - _block.BasePoint.X),
                                           CSng(_currentPt.Y + bb.Top - _block.BasePoint.Y))
                Dim sBR = vp.WorldToScreen(CSng(_currentPt.X + bb.Right - _block.BasePoint.X),
                                           CSng(_currentPt.Y + bb.Bottom - _block.BasePoint.Y))
                Dim rect As New RectangleF(Math.Min(sTL.X, sBR.X), Math.Min(sTL.Y, sBR.Y),
                                           Math.Abs(sBR.X - sTL.X), Math.Abs(sBR.Y - sTL.Y))
                Using pen As New Pen(Color.Lime, 1.0F) With {.DashStyle = DashStyle.Dot}
                    g.DrawRectangle(pen, rect.X, rect.Y, rect.Width, rect.Height)
                End Using
            End If

            ' The crosshair is a fixed 24-pixel cross at the cursor, whatever the zoom.
            Using cp As New Pen(Color.Lime, 1.0F)
                g.DrawLine(cp, cursorPx.X - 12, cursorPx.Y, cursorPx.X + 12, cursorPx.Y)
                g.DrawLine(cp, cursorPx.X, cursorPx.Y - 12, cursorPx.X, cursorPx.Y + 12)
            End Using
        End Sub

        Public Overrides Sub Cancel()
            ' Clearing _state and _block stops the preview and the mouse handling before the base
            ' class ends the command, and the repaint removes the last preview.
            _state = 0
            _block = Nothing
            _canvas.Invalidate()
            MyBase.Cancel()
        End Sub

    End Class

End Namespace
