' Lets the user pick a drawing file, import it as a block definition, answer any attribute
' prompts, and then place the block with two clicks. The first click anchors the insertion point
' and the second fixes the rotation and adds a block reference on the "Layout" layer. Activate
' runs the dialogs and moves to placement. The mouse and key handlers then advance or rewind a
' shared integer state, and DrawPreview draws a different preview for each state from the same
' fields. Cancel clears the state and the block before handing over to the base class.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports MiniCAD.Drawing
Imports MiniCAD.Entities
Imports MiniCAD.Forms
Imports MiniCAD.Localization

Namespace MiniCAD.Commands

    ''' <summary>
    ''' InsertCartiglioCommand — Drives the cartiglio insertion workflow:
    ''' 1. Opens CartiglioSelectorForm to pick a .dwg
    ''' 2. Imports it via DwgBlockImportHelper
    ''' 3. Follow-the-mouse placement with scale +/- and rotate options
    ''' </summary>
    Public Class InsertCartiglioCommand
        Inherits CommandBase

        ''' <summary>
        ''' Scale and rotation are reset in Activate, adjusted by the keys and the mouse, and copied
        ''' into the BlockReference on the final click.
        ''' </summary>
        Public Property ScaleX As Double = 1.0
        Public Property ScaleY As Double = 1.0
        Public Property RotationDeg As Double = 0.0

        ''' <summary>
        ''' Set only after a successful import; DrawPreview draws nothing while it is Nothing, and
        ''' Cancel clears it.
        ''' </summary>
        Private _block As BlockDefinition = Nothing
        ''' <summary>
        ''' In state 1 this is where the block's base point is drawn; in state 2 it is the mouse
        ''' point whose direction from _insertPt gives the angle and where the angle label sits.
        ''' </summary>
        Private _currentPt As PointF
        ''' <summary>
        ''' Written only by the first click, then used as rotation centre and as the final insertion
        ''' point.
        ''' </summary>
        Private _insertPt As PointF
        Private _state As Integer = 0 ' 0: none, 1: follow mouse (placement), 2: rotation stage

        Public Sub New(canvas As DrawingCanvas)
            MyBase.New(canvas)
        End Sub

        Public Overrides Sub Activate()
            MyBase.Activate()
            ' Everything is reset so a reused command instance never carries scale, rotation or a
            ' block over from a previous run.
            _state = 0
            _block = Nothing
            ScaleX = 1.0
            ScaleY = 1.0
            RotationDeg = 0.0

            Try
                ' 1. Show selector dialog
                Dim path As String
                Using frm As New CartiglioSelectorForm()
                    ' Closing the selector without OK, or with a blank path, ends the command
                    ' before anything is imported.
                    If frm.ShowDialog() <> DialogResult.OK OrElse String.IsNullOrWhiteSpace(frm.SelectedDwgPath) Then
                        Cancel()
                        Return
                    End If
                    path = frm.SelectedDwgPath
                End Using

                ' 2. Build block definition
                Dim def = DwgBlockImportHelper.BuildBlockDefinition(Document, path)
                ' A Nothing result is reported to the user and the command is cancelled rather
                ' than entering placement.
                If def Is Nothing Then
                    MessageBox.Show(Loc.T("InsertCartiglioCommand_Msg_ImportFailed"), Loc.T("InsertCartiglioCommand_Title"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Cancel()
                    Return
                End If

                ' --- Text Attributes Check ---
                ' Find text entities with non-empty AttributeTag
                Dim attributeTexts = def.Entities.OfType(Of TextEntity)().Where(Function(t) Not String.IsNullOrEmpty(t.AttributeTag)).ToList()

                ' The attribute dialog appears only when at least one text entity has a tag;
                ' cancelling it aborts the whole insertion.
                If attributeTexts.Count > 0 Then
                    Using attrDlg As New CartiglioAttributesDialog(def.Name, attributeTexts)
                        ' Show dialog asking the user for the attribute values
                        If attrDlg.ShowDialog() <> DialogResult.OK Then
                            ' If the user cancels, we abort the insertion
                            Cancel()
                            Return
                        End If
                    End Using
                End If

                ' 3. Start placement phase
                _block = def
                ' Seeds the preview at the world point under the canvas centre, so the block is
                ' visible before the first mouse move.
                _currentPt = _canvas.Viewport.ScreenToWorld(_canvas.Width / 2, _canvas.Height / 2)
                ' Placement state is entered only after every dialog and the import have
                ' succeeded.
                _state = 1
                SetPrompt(Loc.T("InsertCartiglioCommand_Prompt_Insert", def.Name))
                _canvas.InvalidateScene()

            Catch ex As Exception
                ' Any exception from the dialogs or the import is shown and cancels the command.
                MessageBox.Show(Loc.T("InsertCartiglioCommand_Msg_Error", ex.Message), Loc.T("InsertCartiglioCommand_Title"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                Cancel()
            End Try
        End Sub

        Public Overrides Sub OnMouseMove(e As MouseEventArgs, worldPt As PointF)
            If _state = 1 Then
                ' Phase 1: Follow the mouse for insertion
                _currentPt = worldPt
                _canvas.Invalidate()
            ElseIf _state = 2 Then
                ' Phase 2: Rotating around _insertPt
                _currentPt = worldPt  ' store current mouse for preview angle
                ' The angle is the direction from the anchor to the mouse: dx=1, dy=1 gives Atan2
                ' = π/4, i.e. 45°, with results in the range -180 to 180.
                Dim dx As Double = worldPt.X - _insertPt.X
                Dim dy As Double = worldPt.Y - _insertPt.Y
                ' With the mouse exactly on the anchor no direction exists, so the previous angle
                ' is kept instead of jumping to 0.
                If dx <> 0 OrElse dy <> 0 Then
                    Dim rad = Math.Atan2(dy, dx)
                    Dim deg = rad * 180.0 / Math.PI

                    ' Shift snapping (45 degrees)
                    If (Control.ModifierKeys And Keys.Shift) = Keys.Shift Then
                        ' Holding Shift rounds to the nearest multiple of 45: 52° gives 1.16 → 1 →
                        ' 45°, and 70° gives 1.56 → 2 → 90°; exact halves like 22.5° round to even
                        ' (0.5 → 0).
                        deg = Math.Round(deg / 45.0) * 45.0
                    End If

                    RotationDeg = deg
                End If
                _canvas.Invalidate()
            End If
        End Sub

        Public Overrides Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF)
            If e.Button = MouseButtons.Left Then
                If _state = 1 Then
                    ' First click anchors the base point
                    _insertPt = worldPt
                    ' Resetting the current point gives a zero-length axis line; RotationDeg keeps
                    ' its last value until the mouse moves off the anchor.
                    _currentPt = worldPt
                    _state = 2
                    SetPrompt(Loc.T("InsertCartiglioCommand_Prompt_Rotate"))
                    _canvas.Invalidate()
                ElseIf _state = 2 Then
                    ' Second click finalizes the block with rotation
                    Try
                        ' The layer is ensured first because the new reference is assigned to it.
                        Document.EnsureLayer("Layout")
                        ' Both the name and the definition object are set, so the reference can
                        ' draw without looking the block up.
                        Dim blkRef = New BlockReference(_block.Name, _insertPt) With {
                            .ScaleX = Me.ScaleX,
                            .ScaleY = Me.ScaleY,
                            .RotationDeg = Me.RotationDeg,
                            .Definition = _block,
                            .Layer = "Layout"
                        }
                        Document.AddEntity(blkRef)
                        _canvas.InvalidateScene()

                        ' Finish
                        Finish()
                    Catch ex As Exception
                        MessageBox.Show(Loc.T("InsertCartiglioCommand_Msg_Error", ex.Message), Loc.T("InsertCartiglioCommand_Title"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                        ' A failure while adding the entity is reported and ends the command,
                        ' discarding the placement.
                        Cancel()
                    End Try
                End If
            End If
        End Sub

        ''' <summary>
        ''' Intentionally empty: both clicks are handled on mouse down.
        ''' </summary>
        Public Overrides Sub OnMouseUp(e As MouseEventArgs, worldPt As PointF)
        End Sub

        Public Overrides Sub OnKeyDown(e As KeyEventArgs)
            If e.KeyCode = Keys.Escape Then
                ' Escape while rotating returns to placement but keeps the current scale and
                ' rotation; Escape in any other state cancels.
                If _state = 2 Then
                    ' Escape during rotation goes back to placement phase
                    _state = 1
                    SetPrompt(Loc.T("InsertCartiglioCommand_Prompt_BackToPlacement"))
                    _canvas.Invalidate()
                Else
                    Cancel()
                End If
                Return
            End If

            ' Scale adjustment via Numpad + / - or regular +/-
            If e.KeyCode = Keys.Add OrElse e.KeyCode = Keys.Oemplus Then
                ' Both axes step together by 0.1 and are capped at 100, so they stay equal; the
                ' keys work in either state and are also copied at the final click.
                ScaleX = Math.Min(ScaleX + 0.1, 100.0)
                ScaleY = Math.Min(ScaleY + 0.1, 100.0)
                _canvas.Invalidate()
            End If

            If e.KeyCode = Keys.Subtract OrElse e.KeyCode = Keys.OemMinus Then
                ' Floor of 0.1: from 0.15 a step gives 0.05, which is clamped back to 0.1.
                ScaleX = Math.Max(ScaleX - 0.1, 0.1)
                ScaleY = Math.Max(ScaleY - 0.1, 0.1)
                _canvas.Invalidate()
            End If
        End Sub

        Public Overrides Sub DrawPreview(g As Graphics, vp As Viewport)
            If _block IsNot Nothing Then
                If _state = 1 Then
                    ' Phase 1: Following mouse
                    Dim origScreen = vp.WorldToScreen(_block.BasePoint)
                    Dim currScreen = vp.WorldToScreen(_currentPt)
                    Dim dx As Single = currScreen.X - origScreen.X
                    Dim dy As Single = currScreen.Y - origScreen.Y

                    ' Saving and restoring the graphics state keeps the translation from leaking
                    ' into later drawing even if the loop throws, and the inner Try lets one
                    ' failing entity be skipped.
                    Dim state = g.Save()
                    Try
                        g.TranslateTransform(dx, dy)
                        For Each ent In _block.Entities
                            Try
                                ent.Draw(g, vp)
                            Catch
                            End Try
                        Next
                    Finally
                        g.Restore(state)
                    End Try

                    ' Bounding box preview (translated)
                    Dim bbox = _block.GetBoundingBox()
                    If bbox.HasValue Then
                        Dim br = bbox.Value
                        ' Bounding box corners are moved by the same world offset as the block;
                        ' Min and Abs give a valid rectangle whichever way the screen mapping
                        ' orders the corners.
                        Dim p1 = vp.WorldToScreen(CSng(_currentPt.X + br.Left - _block.BasePoint.X), CSng(_currentPt.Y + br.Top - _block.BasePoint.Y))
                        Dim p2 = vp.WorldToScreen(CSng(_currentPt.X + br.Right - _block.BasePoint.X), CSng(_currentPt.Y + br.Bottom - _block.BasePoint.Y))
                        Dim scrRect = New RectangleF(
                            Math.Min(p1.X, p2.X),
                            Math.Min(p1.Y, p2.Y),
                            Math.Abs(p2.X - p1.X),
                            Math.Abs(p2.Y - p1.Y))
                        Using previewPen = New Pen(Color.Cyan, 1.0F) With {.DashStyle = DashStyle.Dot}
                            g.DrawRectangle(previewPen, scrRect.X, scrRect.Y, scrRect.Width, scrRect.Height)
                        End Using
                    End If

                    Using crossPen = New Pen(Color.Cyan, 1.0F)
                        ' The cursor cross extends 12 pixels each way, 24 pixels across.
                        Dim sz As Single = 12
                        g.DrawLine(crossPen, currScreen.X - sz, currScreen.Y, currScreen.X + sz, currScreen.Y)
                        g.DrawLine(crossPen, currScreen.X, currScreen.Y - sz, currScreen.X, currScreen.Y + sz)
                    End Using

                ElseIf _state = 2 Then
                    ' Phase 2: Rotation preview around _insertPt
                    Try
                        ' Draw block preview rotated
                        _block.Draw(g, vp, _insertPt, ScaleX, ScaleY, RotationDeg, False, 0.0, False, False)
                    Catch
                    End Try

                    ' Draw a little line showing the rotation axis
                    Dim p1 = vp.WorldToScreen(_insertPt)
                    Dim p2 = vp.WorldToScreen(_currentPt)

                    ' The dashed, partly transparent line runs from the anchor to the mouse and
                    ' shows the direction that sets the angle.
                    Using axisPen = New Pen(Color.FromArgb(180, Color.Cyan), 1.0F) With {.DashStyle = DashStyle.Dash}
                        g.DrawLine(axisPen, p1, p2)
                    End Using

                    ' Cyan dot for anchor point
                    Using anchorPen = New Pen(Color.Cyan, 1.0F)
                        Dim sz As Single = 5
                        ' A 5-pixel dot centred on the anchor's screen position.
                        g.FillEllipse(Brushes.Cyan, p1.X - sz / 2, p1.Y - sz / 2, sz, sz)
                    End Using

                    ' Rotation angle text preview
                    Dim txt = $"{RotationDeg:0.0}°"
                    ' The angle label uses one decimal (45 → "45.0°") and sits 10 pixels below and
                    ' right of the cursor.
                    Using br = New Font("Segoe UI", 9.0F)
                        g.DrawString(txt, br, Brushes.Yellow, p2.X + 10, p2.Y + 10)
                    End Using
                End If
            End If
        End Sub

        Public Overrides Sub Cancel()
            ' Clearing the state and the block, then repainting, removes the preview before the
            ' base class cancel runs.
            _state = 0
            _block = Nothing
            _canvas.Invalidate()
            MyBase.Cancel()
        End Sub

    End Class

End Namespace
