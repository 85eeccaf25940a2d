' Moves nested block references on the "elettrico", "gas" or "idraulico" layers to new spots
' inside their enclosing block. In state 0 a click picks the smallest block reference under the
' cursor, and a recursive walk of its definitions collects each special reference with the chain
' of references that encloses it. A modal picker lists them. A choice switches to state 2, where
' mouse moves drive a ghost preview and a click maps the world point back through the chain into
' the container's local coordinates. After each placement the picker reopens with moved entries
' marked, until it is closed or Escape is pressed.
Imports System.Drawing
Imports System.Windows.Forms
Imports MiniCAD.Drawing
Imports MiniCAD.Entities
Imports MiniCAD.Localization

Namespace MiniCAD.Commands

    ''' <summary>
    ''' Move Subblock (modalità normale):
    '''   1. Clicca sul blocco parent che contiene il subblock
    '''   2. Viene mostrata la lista dei subblock speciali (Elettrico/Gas/Idraulico)
    '''   3. Seleziona nella lista e muovi il mouse — il subblock segue il cursore
    '''   4. Clicca per piazzare; il subblock selezionato scompare dalla lista
    '''   5. Torna automaticamente al passo 2 con la lista aggiornata
    '''   6. Esc o chiusura dialog per terminare il comando
    ''' </summary>
    Public Class MoveSubBlockCommand
        Inherits CommandBase

        ''' <summary>
        ''' The entity's layer is lowercased before comparison, so entries here must stay lowercase.
        ''' </summary>
        Private Shared ReadOnly SpecialLayers() As String = {"elettrico", "gas", "idraulico"}
        ''' <summary>
        ''' The handlers act only on 0 (waiting for the parent click) and 2 (the ghost follows the
        ''' cursor and the next click places it).
        ''' </summary>
        Private _state As Integer = 0
        ''' <summary>
        ''' Candidates from the last parent pick. They are kept across picker reopenings so list
        ''' indices stay stable.
        ''' </summary>
        Private _results As List(Of SubBlockResult) = Nothing
        Private _chosen As SubBlockResult = Nothing
        ''' <summary>
        ''' Position of _chosen in _results, or -1. It is recorded in _movedIndices on placement so
        ''' the picker can mark that entry.
        ''' </summary>
        Private _chosenIndex As Integer = -1
        ''' <summary>
        ''' Indices into _results already placed for the current parent. The set is cleared only
        ''' when a new parent is picked.
        ''' </summary>
        Private _movedIndices As New HashSet(Of Integer)

        ''' <summary>
        ''' Shared by every instance of the command, so the cursor bitmap is built once per process.
        ''' </summary>
        Private Shared _pickboxCursor As Cursor = Nothing

        Public Sub New(canvas As DrawingCanvas)
            MyBase.New(canvas)
        End Sub

        ''' <summary>
        ''' _movedIndices and _chosenIndex are not reset here; a new parent pick clears the set, and
        ''' each choice overwrites the index.
        ''' </summary>
        Public Overrides Sub Activate()
            MyBase.Activate()
            _state = 0
            _results = Nothing
            _chosen = Nothing
            _canvas.Cursor = GetPickboxCursor()
            SetPrompt(Loc.T("MoveSubBlockCommand_Prompt_ClickParent"))
            _canvas.InvalidateScene()
        End Sub


        Public Overrides Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF)
            Select Case _state
                ' Clicks in any other state are ignored.
                Case 0 : PickParent(worldPt)
                Case 2 : PlaceSubBlock(worldPt)
            End Select
        End Sub

        Public Overrides Sub OnMouseMove(e As MouseEventArgs, worldPt As PointF)
            If _state = 0 Then
                ' Mantieni il pickbox durante il pick del parent
                _canvas.Cursor = GetPickboxCursor()

            ElseIf _state = 2 Then
                ' Insert vero: muovi il subblock fantasma
                _currentPt = worldPt
                ' Repaints so DrawPreview draws the ghost at the new point.
                _canvas.Invalidate()
            End If
        End Sub

        Public Overrides Sub OnMouseUp(e As MouseEventArgs, worldPt As PointF)
            'Nessuna azione necessaria — PlaceSubBlock avviene su MouseDown nello state 2
        End Sub

        ''' <summary>
        ''' World point where the ghost and the cyan cross are drawn. It is seeded to the canvas
        ''' centre when a sub-block is chosen, so the preview shows before the mouse moves.
        ''' </summary>
        Private _currentPt As PointF


        Private Sub PickParent(worldPt As PointF)
            ' The 8-pixel pick aperture is converted to world units, so the hit tolerance stays
            ' constant on screen at any zoom.
            Dim aperture As Double = _canvas.Viewport.ScreenLenToWorld(8.0)
            Dim bestParent As BlockReference = Nothing
            Dim bestArea As Double = Double.MaxValue
            For Each ent As EntityBase In Document.Entities
                If TypeOf ent Is BlockReference AndAlso ent.HitTest(worldPt, aperture) Then
                    Dim bb = ent.GetBoundingBox()
                    ' Among overlapping hits the smallest bounding box wins. For example, a 10×10
                    ' fixture (area 100) inside a 100×50 room (area 5000) is chosen over the room.
                    ' A reference without a box counts as area 0 and beats any boxed one, and on
                    ' equal areas the first hit is kept because the test is strict.
                    Dim area = If(bb.HasValue, CDbl(bb.Value.Width) * CDbl(bb.Value.Height), 0.0)
                    If area < bestArea Then
                        bestArea = area
                        bestParent = CType(ent, BlockReference)
                    End If
                End If
            Next

            ' A miss, or a reference without a definition, leaves the command in state 0 so the
            ' user can click again.
            If bestParent Is Nothing OrElse bestParent.Definition Is Nothing Then
                SetPrompt(Loc.T("MoveSubBlockCommand_Prompt_NotFound"))
                Return
            End If

            Dim results As New List(Of SubBlockResult)
            ' Definition names are compared case-insensitively and are used only to stop a block
            ' that contains itself.
            Dim visited As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            ' The parent seeds the chain, so results found directly in its definition get a
            ' one-element chain.
            FindSpecialSubBlocks(bestParent.Definition, New List(Of BlockReference) From {bestParent}, results, visited)

            ' With no candidates the command also stays in state 0, with the prompt unchanged,
            ' ready for another parent.
            If results.Count = 0 Then
                MessageBox.Show(Loc.T("MoveSubBlockCommand_Msg_NoSubBlocks"),
                                Loc.T("MoveSubBlockCommand_Caption_NoSubBlocks"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            _results = results
            ' A new parent starts a fresh session, so marks from the previous parent's list must
            ' not carry over.
            _movedIndices.Clear()
            ShowPickerAndContinue()
        End Sub

        ''' <summary>
        ''' Runs the modal picker, then either enters placement for the chosen entry or ends the
        ''' command. PlaceSubBlock calls it again after each placement, which makes the command
        ''' loop.
        ''' </summary>
        Private Sub ShowPickerAndContinue()
            Dim idx As Integer = -1
            Dim chosen = PickSubBlock(_results, _movedIndices, idx)
            ' Dismissing the dialog by the Close button, Escape or the window close ends the whole
            ' command, not just the current parent.
            If chosen Is Nothing Then
                RestoreDefaultCursor()
                Finish()
                Return
            End If

            _chosen = chosen
            _chosenIndex = idx
            ' Integer division gives the pixel centre of the canvas, which is converted to world
            ' units so the ghost appears mid-view.
            _currentPt = _canvas.Viewport.ScreenToWorld(_canvas.Width \ 2, _canvas.Height \ 2)
            _state = 2
            ' The plain arrow is used while placing, so the pickbox does not sit over the preview.
            _canvas.Cursor = Cursors.Default
            SetPrompt(Loc.T("MoveSubBlockCommand_Prompt_PlacePrompt", chosen.SubRef.BlockName))
            _canvas.InvalidateScene()
        End Sub

        Private Sub PlaceSubBlock(worldPt As PointF)
            ' The chain runs from the top-level parent down to the reference whose definition
            ' holds SubRef, so the new insertion point is expressed in that definition's
            ' coordinates.
            Dim insertLocal As PointF = WorldToContainerLocal(worldPt, _chosen.Chain)
            _chosen.SubRef.InsertionPoint = insertLocal

            ' Moving an already moved entry again is harmless, since the set ignores duplicates.
            If _chosenIndex >= 0 Then _movedIndices.Add(_chosenIndex)

            Document.IsModified = True
            _canvas.InvalidateScene()

            ' Torna al pick picker senza terminare
            _state = 0
            _canvas.Cursor = GetPickboxCursor()
            ' State is set to 0 first, so a dismissed picker finishes the command from a neutral
            ' state; a new choice sets it back to 2.
            ShowPickerAndContinue()
        End Sub

        Public Overrides Sub DrawPreview(g As Graphics, vp As Viewport)
            ' Nothing is drawn while picking the parent or after cancel has cleared _chosen.
            If _state <> 2 OrElse _chosen Is Nothing Then Return

            Dim screenPt = vp.WorldToScreen(_currentPt)

            If _chosen.SubRef.Definition IsNot Nothing Then
                ' The ghost's scale is the product of every enclosing reference's scales, and its
                ' rotation is the sum of their angles, both then combined with SubRef's own. For
                ' example, a parent with scale 2 and rotation 30 and a SubRef with scale 0.5 and
                ' rotation 15 give scale 1 at 45 degrees.
                Dim accScaleX As Double = 1.0, accScaleY As Double = 1.0, accRotDeg As Double = 0.0
                For Each chainBr As BlockReference In _chosen.Chain
                    accScaleX *= chainBr.ScaleX
                    accScaleY *= chainBr.ScaleY
                    accRotDeg += chainBr.RotationDeg
                Next
                ' A drawing failure only drops the ghost for this frame; the cross below is still
                ' drawn.
                Try
                    _chosen.SubRef.Definition.Draw(g, vp, _currentPt,
                        accScaleX * _chosen.SubRef.ScaleX,
                        accScaleY * _chosen.SubRef.ScaleY,
                        accRotDeg + _chosen.SubRef.RotationDeg,
                        False, 0, False, False)
                Catch
                End Try
            End If

            ' A 24-pixel cyan cross marks the exact point a click would place.
            Using pen As New Pen(Color.Cyan, 1.0F)
                g.DrawLine(pen, screenPt.X - 12, screenPt.Y, screenPt.X + 12, screenPt.Y)
                g.DrawLine(pen, screenPt.X, screenPt.Y - 12, screenPt.X, screenPt.Y + 12)
            End Using
        End Sub

        Public Overrides Sub OnKeyDown(e As KeyEventArgs)
            ' Other keys are ignored.
            If e.KeyCode = Keys.Escape Then Cancel()
        End Sub

        Public Overrides Sub Cancel()
            ' _movedIndices is left as it is; the next parent pick clears it.
            _state = 0 : _chosen = Nothing : _results = Nothing
            RestoreDefaultCursor()
            _canvas.Invalidate()
            MyBase.Cancel()
        End Sub

        ' =====================================================================
        '  FindSpecialSubBlocks (ricorsivo)
        ' =====================================================================

        Private Shared Sub FindSpecialSubBlocks(def As BlockDefinition,
                                                chainToDef As List(Of BlockReference),
                                                results As List(Of SubBlockResult),
                                                visited As HashSet(Of String))
            ' Depth-first walk that adds a result for each reference on a special layer. It
            ' recurses into every referenced definition, passing a copy of the chain extended by
            ' that reference.
            If def Is Nothing Then Return
            ' The name is added on entry and removed on exit, so only a definition that contains
            ' itself, directly or indirectly, is stopped. A definition reached through two sibling
            ' paths is walked twice, giving separate entries that share the same SubRef with
            ' different chains.
            If Not visited.Add(def.Name) Then Return

            For Each ent As EntityBase In def.Entities
                If TypeOf ent Is BlockReference Then
                    Dim br = CType(ent, BlockReference)

                    ' A special reference is both listed and searched, so special blocks nested
                    ' inside special blocks are listed too.
                    If IsSpecialLayer(br.Layer) Then
                        ' The chain is copied, so later recursion cannot alter this result's
                        ' chain.
                        results.Add(New SubBlockResult() With {
                            .SubRef = br,
                            .Chain = New List(Of BlockReference)(chainToDef)
                        })
                    End If

                    If br.Definition IsNot Nothing Then
                        Dim newChain = New List(Of BlockReference)(chainToDef) From {br}
                        FindSpecialSubBlocks(br.Definition, newChain, results, visited)
                    End If
                End If
            Next

            visited.Remove(def.Name)
        End Sub

        ' =====================================================================
        '  WorldToContainerLocal — calcolo inverso iterativo della catena nested
        ' =====================================================================

        Private Shared Function WorldToContainerLocal(worldPt As PointF, chain As List(Of BlockReference)) As PointF
            ' Steps run from the outermost reference inward, undoing the parent's transform first.
            ' References without a definition are skipped, since they have no base point.
            Dim pt As PointF = worldPt
            For Each br As BlockReference In chain
                If br.Definition IsNot Nothing Then
                    pt = InverseTransformStep(pt, br.InsertionPoint, br.ScaleX, br.ScaleY, br.RotationDeg, br.Definition.BasePoint)
                End If
            Next
            Return pt
        End Function

        ' =====================================================================
        '  InverseTransformStep
        ' =====================================================================
        Private Shared Function InverseTransformStep(pt As PointF,
                                             insertPt As PointF,
                                             scaleX As Double, scaleY As Double,
                                             rotDeg As Double,
                                             basePoint As PointF) As PointF
            ' delta = pt - insertPt
            ' ruota delta all'indietro, poi divide per la scala (se non nulla)
            ' e infine aggiunge basePt
            Dim dx As Double = pt.X - insertPt.X
            Dim dy As Double = pt.Y - insertPt.Y
            ' Worked example: insertion point (10,0), rotation 90, both scales 2, base point
            ' (0,0), world point (10,4). The delta is (0,4); rotating it by -90 gives (4,0), and
            ' dividing by 2 gives local (2,0). As a check, scaling (2,0) by 2, rotating by 90 and
            ' adding (10,0) returns (10,4).
            Dim rad As Double = -rotDeg * Math.PI / 180.0
            Dim cosR As Double = Math.Cos(rad)
            Dim sinR As Double = Math.Sin(rad)
            Dim invX As Double = dx * cosR - dy * sinR
            Dim invY As Double = dx * sinR + dy * cosR
            ' A scale within 0.0001 of zero leaves that axis undivided instead of dividing by a
            ' near-zero value.
            If Math.Abs(scaleX) > 0.0001 Then invX /= scaleX
            If Math.Abs(scaleY) > 0.0001 Then invY /= scaleY
            ' Adding the base point returns to coordinates measured from the definition's origin,
            ' narrowed to single precision for PointF.
            Return New PointF(CSng(invX + basePoint.X), CSng(invY + basePoint.Y))
        End Function

        ' =====================================================================
        '  IsSpecialLayer
        ' =====================================================================
        Private Shared Function IsSpecialLayer(layer As String) As Boolean
            ' Null or empty layers never match.
            If String.IsNullOrEmpty(layer) Then Return False
            ' Invariant lowercasing makes "GAS" or "Idraulico" match regardless of the current
            ' culture.
            Dim l = layer.ToLowerInvariant()
            For Each s In SpecialLayers
                If l = s Then Return True
            Next
            Return False
        End Function

        ' =====================================================================
        '  Pickbox Cursor
        ' =====================================================================
        Private Shared Function GetPickboxCursor() As Cursor
            ' The cursor is built once, and later calls return the cached one.
            If _pickboxCursor IsNot Nothing Then Return _pickboxCursor
            Try
                ' A 32×32 ARGB bitmap cleared to transparent, so only the square outlines show.
                Dim bmp As New Bitmap(32, 32, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
                Using gr = Graphics.FromImage(bmp)
                    gr.Clear(Color.Transparent)
                    Using pen As New Pen(Color.Black, 1.0F)
                        ' A 12-pixel black square outline with a white one just inside it, so the
                        ' pickbox stays visible on both dark and light backgrounds.
                        gr.DrawRectangle(pen, 10, 10, 11, 11)
                    End Using
                    Using pen As New Pen(Color.White, 1.0F)
                        gr.DrawRectangle(pen, 11, 11, 9, 9)
                    End Using
                End Using
                ' The icon handle made from the bitmap becomes the cursor, after which the bitmap
                ' is disposed.
                Dim ico As IntPtr = bmp.GetHicon()
                _pickboxCursor = New Cursor(ico)
                bmp.Dispose()
            Catch
                ' Any failure while building the bitmap cursor falls back to the standard cross.
                _pickboxCursor = Cursors.Cross
            End Try
            Return _pickboxCursor
        End Function

        Private Sub RestoreDefaultCursor()
            ' Leaves the canvas with the cross cursor when the command ends or is cancelled.
            _canvas.Cursor = Cursors.Cross
        End Sub

        ' =====================================================================
        '  PickSubBlock (static)
        ' =====================================================================
        Private Shared Function PickSubBlock(results As List(Of SubBlockResult),
                                             movedIndices As HashSet(Of Integer),
                                             ByRef chosenIndex As Integer) As SubBlockResult
            ' The dialog is disposed when the Using block exits, after its selection has been
            ' read.
            Using dlg As New SubBlockPickerDialog(results, movedIndices)
                If dlg.ShowDialog() = DialogResult.OK Then
                    chosenIndex = dlg.SelectedIndex
                    Return dlg.Selected
                End If
            End Using
            ' Any result other than OK reports no choice and an index of -1.
            chosenIndex = -1
            Return Nothing
        End Function

        ' =====================================================================
        '  SubBlockResult
        ' =====================================================================
        Private Class SubBlockResult
            ''' <summary>
            ''' The reference to relocate, as it sits inside its container's definition.
            ''' </summary>
            Public Property SubRef As BlockReference
            ''' <summary>
            ''' Enclosing references from the top-level parent to SubRef's direct container. It
            ''' always has at least the parent.
            ''' </summary>
            Public Property Chain As List(Of BlockReference)

            Public ReadOnly Property DisplayText As String
                Get
                    ' The nesting label appears only when Chain has two or more references, that
                    ' is, when SubRef lies below a block nested in the parent rather than directly
                    ' in it.
                    Dim nestLabel As String = If(Chain.Count > 1, Loc.T("MoveSubBlockCommand_Label_NestedLevel", Chain.Count), "")
                    Return $"[{SubRef.Layer}]  {SubRef.BlockName}{nestLabel}"
                End Get
            End Property
        End Class
        ''' <summary>
        ''' Modal, dark-themed list of the candidates. It reads the moved set to mark entries but
        ''' never changes it, and reports the choice through Selected and SelectedIndex.
        ''' </summary>
        Private Class SubBlockPickerDialog
            Inherits Form

            Public Property [Selected] As SubBlockResult = Nothing
            Public Property SelectedIndex As Integer = -1

            Private ReadOnly _list As ListBox
            Private ReadOnly _results As List(Of SubBlockResult)
            Private ReadOnly _movedIndices As HashSet(Of Integer)

            Private Shared ReadOnly ClrMoved As Color = Color.FromArgb(30, 100, 30)
            Private Shared ReadOnly ClrMovedFg As Color = Color.FromArgb(140, 255, 140)
            Private Shared ReadOnly ClrNormal As Color = Color.FromArgb(35, 35, 50)
            Private Shared ReadOnly ClrNormalFg As Color = Color.White
            Private Shared ReadOnly ClrSel As Color = Color.FromArgb(55, 95, 145)

            Public Sub New(results As List(Of SubBlockResult), movedIndices As HashSet(Of Integer))
                _results = results
                _movedIndices = movedIndices

                Dim movedCount As Integer = movedIndices.Count
                Text = Loc.T("MoveSubBlockCommand_Dialog_Title")
                Size = New Size(440, 340)
                MinimumSize = New Size(340, 280)
                StartPosition = FormStartPosition.CenterParent
                FormBorderStyle = FormBorderStyle.SizableToolWindow
                BackColor = Color.FromArgb(40, 40, 55)
                ForeColor = Color.White

                Dim lbl As New Label With {
            .Text = Loc.T("MoveSubBlockCommand_Dialog_Header", results.Count, movedCount),
            .Font = New Font("Segoe UI", 9, FontStyle.Bold),
            .ForeColor = Color.LightGray,
            .Location = New Point(10, 10),
            .AutoSize = True
        }

                _list = New ListBox With {
            .Location = New Point(10, 34),
            .Size = New Size(412, 224),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right,
            .BackColor = ClrNormal,
            .ForeColor = ClrNormalFg,
            .BorderStyle = BorderStyle.FixedSingle,
            .Font = New Font("Segoe UI", 9),
            .DrawMode = DrawMode.OwnerDrawFixed,
            .ItemHeight = 20
        }
                ' Items are added in _results order, so a list index is also the index into
                ' _results and into the moved set.
                For Each r In results : _list.Items.Add(r.DisplayText) : Next

                ' Preselects the first entry not yet moved, or the first entry if all have been
                ' moved, so Enter always has something to accept.
                Dim firstFree As Integer = -1
                For i = 0 To results.Count - 1
                    If Not movedIndices.Contains(i) Then
                        firstFree = i
                        Exit For
                    End If
                Next
                If firstFree >= 0 Then
                    _list.SelectedIndex = firstFree
                ElseIf _list.Items.Count > 0 Then
                    _list.SelectedIndex = 0
                End If

                AddHandler _list.DrawItem, AddressOf OnDrawItem
                ' Double-click and the Move button share AcceptSelection.
                AddHandler _list.DoubleClick, Sub() AcceptSelection()

                Dim btnMove As New Button With {
            .Text = Loc.T("MoveSubBlockCommand_Button_Move"),
            .Size = New Size(95, 28),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.FromArgb(55, 95, 145),
            .ForeColor = Color.White
        }
                btnMove.FlatAppearance.BorderColor = Color.FromArgb(80, 100, 130)
                AddHandler btnMove.Click, Sub() AcceptSelection()

                ' Its Cancel result closes the modal dialog without setting Selected, which
                ' PickSubBlock treats as the end of the command.
                Dim btnCancel As New Button With {
            .Text = Loc.T("Common_Close"),
            .Size = New Size(95, 28),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.FromArgb(80, 55, 55),
            .ForeColor = Color.White,
            .DialogResult = DialogResult.Cancel
        }
                btnCancel.FlatAppearance.BorderColor = Color.FromArgb(80, 100, 130)

                ' Buttons are repositioned on every resize: with 95-pixel widths, Close gets an
                ' 8-pixel right margin and Move sits 6 pixels to its left.
                AddHandler Me.Resize, Sub()
                                          btnCancel.Location = New Point(ClientSize.Width - 103, ClientSize.Height - 36)
                                          btnMove.Location = New Point(ClientSize.Width - 204, ClientSize.Height - 36)
                                      End Sub

                AcceptButton = btnMove
                CancelButton = btnCancel
                Controls.AddRange(New Control() {lbl, _list, btnMove, btnCancel})
                ' Initial placement is set here as well, since the Resize handler may not run
                ' before the form is shown.
                btnCancel.Location = New Point(ClientSize.Width - 103, ClientSize.Height - 36)
                btnMove.Location = New Point(ClientSize.Width - 204, ClientSize.Height - 36)
            End Sub

            Private Sub OnDrawItem(sender As Object, e As DrawItemEventArgs)
                ' The index is -1 when the list has no items to draw.
                If e.Index < 0 Then Return
                Dim isMoved As Boolean = _movedIndices.Contains(e.Index)
                Dim bgClr As Color, fgClr As Color

                ' The selection colour takes priority over the moved colour, but the green dot
                ' below is drawn either way.
                If (e.State And DrawItemState.Selected) <> 0 Then
                    bgClr = ClrSel : fgClr = Color.White
                ElseIf isMoved Then
                    bgClr = ClrMoved : fgClr = ClrMovedFg
                Else
                    bgClr = ClrNormal : fgClr = ClrNormalFg
                End If

                Using br As New SolidBrush(bgClr)
                    e.Graphics.FillRectangle(br, e.Bounds)
                End Using

                If isMoved Then
                    Dim dotSz As Integer = 10
                    Dim dotX As Integer = e.Bounds.Left + 4
                    Dim dotY As Integer = e.Bounds.Top + (e.Bounds.Height - dotSz) \ 2
                    Using br As New SolidBrush(Color.LimeGreen)
                        e.Graphics.FillEllipse(br, dotX, dotY, dotSz, dotSz)
                    End Using
                End If

                ' Text starts at 20 pixels when a dot is drawn (4 margin, 10 dot, 6 gap),
                ' otherwise at 4.
                Dim textX As Integer = e.Bounds.Left + If(isMoved, 20, 4)
                Using br As New SolidBrush(fgClr)
                    e.Graphics.DrawString(_list.Items(e.Index).ToString(), e.Font, br,
                                  New RectangleF(textX, e.Bounds.Top, e.Bounds.Width - textX, e.Bounds.Height),
                                  New StringFormat() With {.LineAlignment = StringAlignment.Center})
                End Using
            End Sub

            Private Sub AcceptSelection()
                ' With nothing selected the dialog stays open.
                If _list.SelectedIndex < 0 Then Return
                SelectedIndex = _list.SelectedIndex
                [Selected] = _results(_list.SelectedIndex)
                ' Setting DialogResult on the modal form makes ShowDialog return OK.
                DialogResult = DialogResult.OK
                Close()
            End Sub
        End Class

    End Class


End Namespace
