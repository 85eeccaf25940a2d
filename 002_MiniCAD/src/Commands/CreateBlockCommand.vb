' Runs the BLOCK command as a small state machine. It either starts from entities selected before
' activation or collects them itself through click picks and drag rectangles, then asks for a
' name, then waits for a base point. Mouse and key handlers branch on _state: STATE_SELECTING
' drives picking and the rubber-band preview, and STATE_WAIT_BASE turns the next left click into
' CreateBlock. ShowNameDialog is the only step that moves to STATE_WAIT_BASE, and it ends the
' command instead when the name is cancelled, blank or a refused duplicate. CreateBlock copies the
' entities into a new definition, removes the originals and inserts one reference in their place.
Imports System.Drawing
Imports System.Windows.Forms
Imports MiniCAD.Drawing
Imports MiniCAD.Entities
Imports MiniCAD.Localization

Namespace MiniCAD.Commands

    ''' <summary>
    ''' Comando BLOCK: crea un blocco dagli oggetti selezionati.
    ''' 
    ''' Flusso: avvio con o senza pre-selezione. Se pre-selezionati, chiede subito il nome,
    ''' poi il punto di base. Se senza selezione, attende la selezione (tasto destro = conferma),
    ''' poi nome, poi base point.
    ''' </summary>
    Public Class CreateBlockCommand
        Inherits CommandBase

        ''' <summary>
        ''' Entities that will go into the block. It starts as a copy of the caller's list and, in
        ''' self-selection mode, grows as picks and windows mark new entities selected.
        ''' </summary>
        Private _selectedEntities As List(Of EntityBase)
        Private Const STATE_SELECTING As Integer = 0
        Private Const STATE_WAIT_BASE As Integer = 1
        Private _state As Integer = STATE_SELECTING
        Private _blockName As String = ""
        ''' <summary>
        ''' True only when the command began with nothing selected. Cancel uses it to clear the
        ''' IsSelected flags this command set, leaving a caller's pre-selection untouched.
        ''' </summary>
        Private _selfSelecting As Boolean = False

        ' Drag-selection state
        Private _dragging As Boolean = False
        ''' <summary>
        ''' World-space anchor of the current left-button drag. OnMouseUp compares it with the
        ''' release point to tell a click from a window or crossing drag.
        ''' </summary>
        Private _dragStart As PointF
        Private _currentPt As PointF

        Public Sub New(canvas As DrawingCanvas, selected As List(Of EntityBase))
            MyBase.New(canvas)
            ' Copying into a new list keeps later Add calls from changing the caller's list, while
            ' the entity objects themselves stay shared.
            _selectedEntities = New List(Of EntityBase)(selected)
        End Sub

        Public Overrides Sub Activate()
            MyBase.Activate()
            ' With a pre-selection the name dialog opens at once, so selection state and drag
            ' handling are never used.
            If _selectedEntities.Count > 0 Then
                SetPrompt(Loc.T("CreateBlockCommand_Prompt_EnterName"))
                ShowNameDialog()
            Else
                _selfSelecting = True
                _state = STATE_SELECTING
                SetPrompt(Loc.T("CreateBlockCommand_Prompt_SelectObjects"))
            End If
        End Sub

        Private Sub ConfirmSelection()
            ' An empty selection shows a message but does not finish, so the command stays in
            ' STATE_SELECTING and the user can keep picking.
            If _selectedEntities.Count = 0 Then
                MessageBox.Show(Loc.T("CreateBlockCommand_Msg_NoObjectsSelected"),
                                Loc.T("CreateBlockCommand_Caption_CreateBlock"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            SetPrompt(Loc.T("CreateBlockCommand_Prompt_EnterName"))
            ShowNameDialog()
        End Sub

        Private Sub ShowNameDialog()
            Using dlg As New BlockNameDialog()
                ' Any result other than OK ends the command without touching the document.
                If dlg.ShowDialog(CType(_canvas, IWin32Window)) <> DialogResult.OK Then
                    Me.Finish()
                    Exit Sub
                End If
                ' The name is trimmed, so " Door " becomes "Door", and a name made only of spaces
                ' becomes empty and is rejected below.
                _blockName = dlg.BlockName.Trim()
                If String.IsNullOrEmpty(_blockName) Then
                    MessageBox.Show(Loc.T("CreateBlockCommand_Msg_InvalidName"),
                                    Loc.T("CreateBlockCommand_Caption_CreateBlock"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Me.Finish()
                    Exit Sub
                End If
                ' A name that already exists is accepted only if the user answers Yes; No ends the
                ' command.
                If Document.Blocks.ContainsKey(_blockName) Then
                    If MessageBox.Show(Loc.T("CreateBlockCommand_Msg_BlockExists", _blockName),
                                       Loc.T("CreateBlockCommand_Caption_CreateBlock"),
                                       MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                        Me.Finish()
                        Exit Sub
                    End If
                End If
            End Using
            ' Reached only after every check passes. From here a left click places the base point
            ' and a right click cancels.
            _state = STATE_WAIT_BASE
            SetPrompt(Loc.T("CreateBlockCommand_Prompt_ClickBasePoint"))
        End Sub

        Public Overrides Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF)
            If _state = STATE_SELECTING Then
                If e.Button = MouseButtons.Left Then
                    ' Start drag selection
                    _dragStart = worldPt
                    _currentPt = worldPt
                    _dragging = True
                ElseIf e.Button = MouseButtons.Right Then
                    ' Right click confirms the selection made so far, the same as Return or Space.
                    ConfirmSelection()
                End If
            ElseIf _state = STATE_WAIT_BASE Then
                If e.Button = MouseButtons.Left Then
                    CreateBlock(worldPt)
                ElseIf e.Button = MouseButtons.Right Then
                    Cancel()
                End If
            End If
        End Sub

        Public Overrides Sub OnMouseMove(e As MouseEventArgs, worldPt As PointF)
            ' The cursor point is tracked in every state, but a repaint is requested only while a
            ' selection rectangle is being dragged.
            _currentPt = worldPt
            If _state = STATE_SELECTING AndAlso _dragging Then
                _canvas.Invalidate()
            End If
        End Sub

        Public Overrides Sub OnMouseUp(e As MouseEventArgs, worldPt As PointF)
            If _state = STATE_SELECTING AndAlso _dragging AndAlso e.Button = MouseButtons.Left Then
                _dragging = False
                ' Five screen pixels are converted to world units, so the click tolerance looks
                ' the same on screen at any zoom.
                Dim tolerance = Viewport.ScreenLenToWorld(5)
                Dim dx = Math.Abs(worldPt.X - _dragStart.X)
                Dim dy = Math.Abs(worldPt.Y - _dragStart.Y)
                ' A press counts as a click only if both axes move less than the tolerance. With a
                ' tolerance of 0.5, moving 0.3 across and 0.4 down picks the nearest entity, while
                ' moving 0.6 across makes a window or crossing selection.
                If dx < tolerance AndAlso dy < tolerance Then
                    PickNearest(worldPt, tolerance)
                Else
                    WindowSelect(_dragStart, worldPt)
                End If
                _canvas.Invalidate()
                SetPrompt(Loc.T("CreateBlockCommand_Prompt_ObjectsSelected", _selectedEntities.Count))
            End If
        End Sub

        Public Overrides Sub OnKeyDown(e As KeyEventArgs)
            ' Escape cancels from either state, including while the base point is awaited.
            If e.KeyCode = Keys.Escape Then
                Me.Cancel()
                Exit Sub
            End If
            If _state = STATE_SELECTING Then
                If e.KeyCode = Keys.Return OrElse e.KeyCode = Keys.Space Then
                    ConfirmSelection()
                End If
            End If
        End Sub

        Public Overrides Sub Cancel()
            If _selfSelecting Then
                ' Only the flags set by this command are cleared; pre-selected entities keep their
                ' selection.
                For Each ent In _selectedEntities : ent.IsSelected = False : Next
                _canvas.Invalidate()
            End If
            MyBase.Cancel()
        End Sub

        ''' <summary>
        ''' Seleziona l'entita' colpita con il bounding box piu' piccolo vicino al punto cliccato.
        ''' </summary>
        Private Sub PickNearest(worldPt As PointF, tolerance As Double)
            ' Starting at Double.MaxValue makes the first hit entity win. Later hits replace it
            ' only with a strictly smaller area, so on a tie the earlier entity stays.
            Dim best As EntityBase = Nothing
            Dim bestArea As Double = Double.MaxValue
            For Each ent In Document.Entities
                If Not ent.IsVisible Then Continue For
                ' Cheap bounding-box pre-filter before the expensive HitTest
                Dim bbox = ent.GetBoundingBox()
                ' Entities without a bounding box skip this filter and are judged by HitTest
                ' alone.
                If bbox.HasValue Then
                    Dim r = bbox.Value
                    r.Inflate(CSng(tolerance), CSng(tolerance))
                    If Not r.Contains(worldPt) Then Continue For
                End If
                If ent.HitTest(worldPt, tolerance) Then
                    ' Area serves as a size ranking. If a 10 by 10 frame and a 2 by 3 symbol both
                    ' pass HitTest, 6 beats 100 and the symbol is picked. An entity without a
                    ' bounding box scores 0 and beats any boxed entity.
                    Dim area = If(bbox.HasValue, CDbl(bbox.Value.Width) * CDbl(bbox.Value.Height), 0.0)
                    If area < bestArea Then
                        bestArea = area
                        best = ent
                    End If
                End If
            Next
            ' Picking an entity that is already selected does nothing, so it is neither toggled
            ' off nor added twice.
            If best IsNot Nothing AndAlso Not best.IsSelected Then
                best.IsSelected = True
                _selectedEntities.Add(best)
            End If
        End Sub

        ''' <summary>
        ''' Selects entities completely (or partially) within the drag rectangle.
        ''' Drag left→right: window select (entity fully inside).
        ''' Drag right→left: crossing select (entity touches the rectangle).
        ''' </summary>
        Private Sub WindowSelect(p1 As PointF, p2 As PointF)
            ' The direction comes from world X. A release point further right than the start
            ' selects only what lies fully inside; an equal or smaller X gives crossing behaviour.
            Dim windowMode = p2.X > p1.X
            Dim x1 = Math.Min(p1.X, p2.X), y1 = Math.Min(p1.Y, p2.Y)
            Dim x2 = Math.Max(p1.X, p2.X), y2 = Math.Max(p1.Y, p2.Y)
            ' Normalising the corners lets both drag directions build the same rectangle. For
            ' example, start (10,5) and end (0,0) give x 0, y 0, width 10, height 5.
            Dim selRect = New RectangleF(CSng(x1), CSng(y1), CSng(x2 - x1), CSng(y2 - y1))
            For Each ent In Document.Entities
                If Not ent.IsVisible Then Continue For
                Dim bbox = ent.GetBoundingBox()
                ' Entities without a bounding box can never be caught by a rectangle; only a click
                ' pick through HitTest reaches them.
                If Not bbox.HasValue Then Continue For
                ' Window mode needs the whole box inside selRect, while crossing mode needs only
                ' an overlap.
                Dim hit = If(windowMode, selRect.Contains(bbox.Value), selRect.IntersectsWith(bbox.Value))
                If hit AndAlso Not ent.IsSelected Then
                    ent.IsSelected = True
                    _selectedEntities.Add(ent)
                End If
            Next
        End Sub

        Public Overrides Sub DrawPreview(g As Graphics, vp As Drawing.Viewport)
            If _state = STATE_SELECTING AndAlso _dragging Then
                Dim sp1 = vp.WorldToScreen(_dragStart)
                Dim sp2 = vp.WorldToScreen(_currentPt)
                Dim rect = New RectangleF(Math.Min(sp1.X, sp2.X), Math.Min(sp1.Y, sp2.Y),
                                          Math.Abs(sp2.X - sp1.X), Math.Abs(sp2.Y - sp1.Y))
                ' The drag direction picks the same window or crossing split that WindowSelect
                ' will apply, so the colour shows which selection the release will make.
                If sp2.X > sp1.X Then
                    ' Window (L→R): solid blue
                    Using fill As New SolidBrush(Color.FromArgb(30, 0, 120, 255)),
                          pen As New Pen(Color.DeepSkyBlue, 1)
                        g.FillRectangle(fill, rect)
                        g.DrawRectangle(pen, rect.X, rect.Y, rect.Width, rect.Height)
                    End Using
                Else
                    ' Crossing (R→L): dashed green
                    Using fill As New SolidBrush(Color.FromArgb(30, 0, 200, 0)),
                          pen As New Pen(Color.LimeGreen, 1) With {.DashStyle = Drawing2D.DashStyle.Dash}
                        g.FillRectangle(fill, rect)
                        g.DrawRectangle(pen, rect.X, rect.Y, rect.Width, rect.Height)
                    End Using
                End If
            End If
        End Sub

        Private Sub CreateBlock(basePt As PointF)
            ' The definition's base point is also where the reference is inserted, so the block
            ' appears where the originals were.
            Dim definition As New BlockDefinition(_blockName) With {.BasePoint = basePt}
            For Each ent In _selectedEntities
                ' Clones are taken before the originals are removed, so the definition holds its
                ' own copies rather than the document's entities.
                definition.AddEntity(ent.Clone())
            Next
            Document.AddBlock(definition)
            Document.RemoveEntities(_selectedEntities)
            ' A single reference on the current layer replaces all the removed entities.
            Dim blockRef As New BlockReference(_blockName, basePt) With {
                .Definition = definition,
                .Layer = Document.CurrentLayer
            }
            Document.AddEntity(blockRef)
            _canvas.Invalidate()
            MessageBox.Show(Loc.T("CreateBlockCommand_Msg_BlockCreated", _blockName, _selectedEntities.Count, basePt.X.ToString("F3"), basePt.Y.ToString("F3")),
                            Loc.T("CreateBlockCommand_Caption_CreateBlock"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Me.Finish()
        End Sub

    End Class

    ''' <summary>
    ''' Dialog semplice per inserimento nome blocco.
    ''' </summary>
    Friend Class BlockNameDialog
        Inherits Form

        Private _txtName As TextBox
        Public Property BlockName As String = ""

        Public Sub New()
            Me.Text = Loc.T("CreateBlockCommand_Caption_CreateBlock")
            Me.FormBorderStyle = FormBorderStyle.FixedDialog
            Me.StartPosition = FormStartPosition.CenterParent
            Me.ClientSize = New Size(300, 105)
            Me.MaximizeBox = False
            Me.MinimizeBox = False

            Dim lbl As New Label() With {
                .Text = Loc.T("CreateBlockCommand_Dialog_NameLabel"),
                .Location = New Point(10, 18),
                .AutoSize = True
            }
            _txtName = New TextBox() With {.Location = New Point(110, 15), .Width = 170}

            Dim lblNote As New Label() With {
                .Text = Loc.T("CreateBlockCommand_Dialog_BasePointNote"),
                .ForeColor = Color.DimGray,
                .Font = New Font("Segoe UI", 7.5F, FontStyle.Italic),
                .Location = New Point(10, 45),
                .AutoSize = True
            }

            Dim btnOK As New Button() With {.Text = Loc.T("Common_OK"), .Location = New Point(120, 72), .DialogResult = DialogResult.OK}
            Dim btnCancel As New Button() With {.Text = Loc.T("Common_Cancel"), .Location = New Point(210, 72), .DialogResult = DialogResult.Cancel}
            ' AcceptButton and CancelButton map Enter and Escape to the two buttons, whose
            ' DialogResult values close the dialog.
            Me.AcceptButton = btnOK
            Me.CancelButton = btnCancel
            Me.Controls.AddRange(New Control() {lbl, _txtName, lblNote, btnOK, btnCancel})
        End Sub

        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            ' The text is copied only on OK, so a cancelled dialog leaves BlockName empty.
            If Me.DialogResult = DialogResult.OK Then BlockName = _txtName.Text
            MyBase.OnFormClosing(e)
        End Sub

    End Class

End Namespace
