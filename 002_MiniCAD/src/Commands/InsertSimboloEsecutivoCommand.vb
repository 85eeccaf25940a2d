' Drives the interactive insertion of a symbol drawing into the document as a block reference.
' Activate shows a selector dialog, imports the chosen DWG file into a BlockDefinition and enters
' placement. Mouse moves update the cursor position that DrawPreview renders, and left clicks
' advance from placement to rotation and then create the reference. The fields _state, _block,
' _insertPt and _currentPt are shared by the input handlers and the preview, so each handler
' checks _state before acting. Escape steps back from rotation to placement or cancels from any
' other state, and the plus and minus keys change both scale factors together.
Imports System.Drawing.Drawing2D
Imports MiniCAD.Drawing
Imports MiniCAD.Entities
Imports MiniCAD.Forms

Namespace MiniCAD.Commands

    ''' <summary>
    ''' Comando per inserire un simbolo esecutivo.
    ''' Flow: apri SimboliEsecutiviSelectorForm,
    ''' importa il DWG come BlockDefinition (via DwgBlockImportHelper), quindi:
    '''   State 1 — piazzamento: posiziona il preview al cursore; click sinistro = conferma
    '''   State 2 — rotazione: muovi il cursore per impostare l'angolo in gradi; click sinistro = conferma
    ''' Il BlockReference inserito ha la Definition già collegata e Name = nome del blocco.
    ''' </summary>
    Public Class InsertSimboloEsecutivoCommand
        Inherits CommandBase

        ' ── Stato comando ─────────────────────────────────────────────────────
        Private _ScaleX As Double = 1.0
        ''' <summary>
        ''' Both scale factors are changed together by the plus and minus keys and are copied into
        ''' the BlockReference on the final click. Activate resets them to 1.0.
        ''' </summary>
        Public Property ScaleX As Double
            Get
                Return _ScaleX
            End Get
            Set(value As Double)
                _ScaleX = value
            End Set
        End Property

        Private _ScaleY As Double = 1.0
        Public Property ScaleY As Double
            Get
                Return _ScaleY
            End Get
            Set(value As Double)
                _ScaleY = value
            End Set
        End Property

        ''' <summary>
        ''' Angle in degrees from the insertion point to the cursor. It keeps its last value when
        ''' Escape returns to placement, so a second rotation phase starts from it.
        ''' </summary>
        Public Property RotationDeg As Double = 0.0
        Private _block As BlockDefinition = Nothing          ' BlockDefinition importata
        Private _currentPt As PointF                         ' posizione corrente del cursore
        Private _insertPt As PointF                          ' punto di inserimento (base block)
        Private _state As Integer = 0   ' 0=idle, 1=piazzamento, 2=rotazione

        Public Sub New(canvas As DrawingCanvas)
            MyBase.New(canvas)
        End Sub

        ' ── Activation ────────────────────────────────────────────────────────
        Public Overrides Sub Activate()
            ' State is reset before the dialog opens, so a command object reused after an earlier
            ' run starts with no block and with default scale and rotation, even if the dialog is
            ' then dismissed.
            MyBase.Activate()
            _state = 0 : _block = Nothing
            ScaleX = 1.0
            ScaleY = 1.0
            RotationDeg = 0

            Try
                ' ── Apre selettore simboli esecutivi ────────────────────────────
                Dim dwgPath As String
                ' The path is copied into dwgPath, declared outside the Using block, so it is
                ' still available after the form is disposed. A result other than OK, or a blank
                ' path, cancels before any import.
                Using selector As New SimboliEsecutiviSelectorForm()
                    If selector.ShowDialog() <> DialogResult.OK OrElse
                       String.IsNullOrWhiteSpace(selector.SelectedDwgPath) Then
                        Cancel()
                        Return
                    End If
                    dwgPath = selector.SelectedDwgPath
                End Using

                ' ── Importazione DWG → BlockDefinition ──────────────────────────
                Dim importedBlock = DwgBlockImportHelper.BuildBlockDefinition(Document, dwgPath)
                ' A Nothing result shows a warning and cancels, leaving _block unset so
                ' DrawPreview draws nothing.
                If importedBlock Is Nothing Then
                    MessageBox.Show(Localization.Loc.T("InsertSimboloEsecutivoCommand_Msg_ImportFailed"), Localization.Loc.T("InsertSimboloEsecutivoCommand_Title"),
                        MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Cancel()
                    Return
                End If

                _block = importedBlock

                ' ── Inizio piazzamento: preview segue il cursore ─────────────────
                _currentPt = _canvas.Viewport.ScreenToWorld(_canvas.Width / 2, _canvas.Height / 2)
                ' The preview starts at the world point under the canvas centre, so the symbol is
                ' visible before the first mouse move. Only from this point do the mouse handlers
                ' act.
                _state = 1

                SetPrompt(Localization.Loc.T("InsertSimboloEsecutivoCommand_Prompt_Insert", importedBlock.Name))
                _canvas.InvalidateScene()
            Catch ex As Exception
                ' Any exception from the dialog, the import or the viewport conversion lands here
                ' and cancels the command.
                MessageBox.Show(Localization.Loc.T("InsertSimboloEsecutivoCommand_Msg_Error", ex.Message), Localization.Loc.T("InsertSimboloEsecutivoCommand_Title"),
                    MessageBoxButtons.OK, MessageBoxIcon.Error)
                Cancel()
            End Try
        End Sub

        ' ── Mouse move ───────────────────────────────────────────────────────
        Public Overrides Sub OnMouseMove(e As MouseEventArgs, worldPt As PointF)
            ' In placement only the cursor position is stored; DrawPreview does the alignment.
            If _state = 1 Then
                _currentPt = worldPt
                _canvas.Invalidate()
            ElseIf _state = 2 Then
                _currentPt = worldPt
                ' Calcola angolo rispetto al punto di inserimento
                Dim dx = worldPt.X - _insertPt.X
                Dim dy = worldPt.Y - _insertPt.Y
                ' A cursor exactly on the insertion point gives no direction, so the previous
                ' angle is kept. Example: dx = 1 and dy = 1 give 45 degrees; Atan2 results lie
                ' between -180 and 180.
                If dx <> 0 OrElse dy <> 0 Then
                    ' Angolo in gradi: 0° = destra, 90° = su
                    Dim angle = Math.Atan2(dy, dx) * 180.0 / Math.PI

                    ' Shift per snap a 45°
                    If (Control.ModifierKeys And Keys.Shift) = Keys.Shift Then
                        ' Rounds to the nearest multiple of 45: 50 degrees becomes 45 (50/45 ≈
                        ' 1.11 rounds to 1) and 70 becomes 90 (≈ 1.56 rounds to 2). Math.Round
                        ' uses banker's rounding, so exactly 22.5 becomes 0.
                        angle = Math.Round(angle / 45.0) * 45.0
                    End If

                    RotationDeg = angle
                End If
                _canvas.Invalidate()
            End If
        End Sub

        ' ── Mouse down ───────────────────────────────────────────────────────
        Public Overrides Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF)
            ' Buttons other than the left one are ignored in every state.
            If e.Button <> MouseButtons.Left Then Return

            If _state = 1 Then
                ' Conferma punto di inserimento — passa a rotazione
                _insertPt = worldPt
                ' Setting the cursor to the click point makes the rotation guide line start with
                ' zero length until the mouse moves.
                _currentPt = worldPt
                _state = 2
                SetPrompt(Localization.Loc.T("InsertSimboloEsecutivoCommand_Prompt_Rotate"))
                _canvas.Invalidate()

            ElseIf _state = 2 Then
                ' Conferma rotazione — crea BlockReference e termina
                Try
                    ' The reference receives the imported definition object itself plus the
                    ' current scale, rotation and layer. Finish runs only after AddEntity
                    ' succeeds, and any exception cancels instead.
                    Dim blockRef As New BlockReference(_block.Name, _insertPt) With {
                        .ScaleX = ScaleX,
                        .ScaleY = ScaleY,
                        .RotationDeg = Me.RotationDeg,
                        .Definition = _block,
                        .Layer = Document.CurrentLayer
                    }

                    Document.AddEntity(blockRef)
                    _canvas.InvalidateScene()
                    Finish()
                Catch ex As Exception
                    MessageBox.Show(Localization.Loc.T("InsertSimboloEsecutivoCommand_Msg_Error", ex.Message), Localization.Loc.T("InsertSimboloEsecutivoCommand_Title"),
                        MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Cancel()
                End Try
            End If
        End Sub

        Public Overrides Sub OnMouseUp(e As MouseEventArgs, worldPt As PointF)
            ' Non utilizzato per questo comando
        End Sub

        ' ── Keyboard ─────────────────────────────────────────────────────────
        Public Overrides Sub OnKeyDown(e As KeyEventArgs)
            If e.KeyCode = Keys.Escape Then
                ' Escape during rotation keeps _insertPt and RotationDeg and goes back to
                ' following the cursor. In placement or idle it cancels the command.
                If _state = 2 Then
                    ' Torna a stato 1 (piazzamento)
                    _state = 1
                    SetPrompt(Localization.Loc.T("InsertSimboloEsecutivoCommand_Prompt_BackToPlacement"))
                    _canvas.Invalidate()
                Else
                    Cancel()
                End If
            ElseIf e.KeyCode = Keys.Add OrElse e.KeyCode = Keys.Oemplus Then
                ' Aumenta scala
                ScaleX = Math.Min(ScaleX + 0.1, 100.0)
                ' Each press adds 0.1 to both factors, capped at 100. The subtract branch stops at
                ' 0.1, so nine presses from 1.0 reach about 0.1 and further presses leave it
                ' there. These keys act in any state, including idle.
                ScaleY = Math.Min(ScaleY + 0.1, 100.0)
                _canvas.Invalidate()
            ElseIf e.KeyCode = Keys.Subtract OrElse e.KeyCode = Keys.OemMinus Then
                ' Diminuisce scala
                ScaleX = Math.Max(ScaleX - 0.1, 0.1)
                ScaleY = Math.Max(ScaleY - 0.1, 0.1)
                _canvas.Invalidate()
            End If
        End Sub

        ' ── Preview ──────────────────────────────────────────────────────────
        Public Overrides Sub DrawPreview(g As Graphics, vp As Viewport)
            ' Nothing is drawn before a block is imported or after Cancel clears it.
            If _block Is Nothing Then Return

            ' Durante lo stato 1 (piazzamento), mostra preview del simbolo
            ' Allineamento del punto base al cursore
            If _state = 1 Then
                ' The offset between the block base point and the cursor is taken in screen pixels
                ' and applied as a graphics translation, so entities drawn at their own world
                ' coordinates land with the base point under the cursor. Example: base at screen
                ' (100, 200) and cursor at (150, 180) give an offset of (50, -20). Scale and
                ' rotation are not applied in this phase.
                Dim basePtScreen = vp.WorldToScreen(_block.BasePoint)
                Dim targetPtScreen = vp.WorldToScreen(_currentPt)
                Dim offsetX = targetPtScreen.X - basePtScreen.X
                Dim offsetY = targetPtScreen.Y - basePtScreen.Y

                ' Disegna le entità con traslazione
                Dim state = g.Save()
                ' Save, with Restore in Finally, undoes the translation even if drawing throws, so
                ' later drawing on the same Graphics is not shifted. A single entity that fails to
                ' draw is skipped and the rest still draw.
                Try
                    g.TranslateTransform(offsetX, offsetY)
                    For Each ent In _block.Entities
                        Try
                            ent.Draw(g, vp)
                        Catch
                        End Try
                    Next
                Finally
                    g.Restore(state)
                End Try

                ' Riquadro tratteggiato del bounding box
                Dim bbox = _block.GetBoundingBox()
                ' The box is the block's bounding box moved by cursor minus base point in world
                ' units. Min and Abs rebuild a rectangle with positive size whichever way the
                ' screen conversion orders the corners.
                If bbox.HasValue Then
                    Dim bb = bbox.Value
                    Dim sTL = vp.WorldToScreen(CSng(_currentPt.X + bb.Left - _block.BasePoint.X), CSng(_currentPt.Y + bb.Top - _block.BasePoint.Y))
                    Dim sBR = vp.WorldToScreen(CSng(_currentPt.X + bb.Right - _block.BasePoint.X), CSng(_currentPt.Y + bb.Bottom - _block.BasePoint.Y))
                    Dim boxRect As New RectangleF(Math.Min(sTL.X, sBR.X), Math.Min(sTL.Y, sBR.Y),
                                                  Math.Abs(sBR.X - sTL.X), Math.Abs(sBR.Y - sTL.Y))

                    Using previewPen As New Pen(Color.Cyan, 1.0F)
                        previewPen.DashStyle = DashStyle.Dot
                        g.DrawRectangle(previewPen, boxRect.X, boxRect.Y, boxRect.Width, boxRect.Height)
                    End Using
                End If

                ' Crosshair che segue il cursore per mostrare dove andrà il punto di inserimento
                Using crosshairPen As New Pen(Color.Cyan, 1.0F)
                    Dim crossSize As Single = 12
                    g.DrawLine(crosshairPen, targetPtScreen.X - crossSize, targetPtScreen.Y,
                              targetPtScreen.X + crossSize, targetPtScreen.Y)
                    g.DrawLine(crosshairPen, targetPtScreen.X, targetPtScreen.Y - crossSize,
                              targetPtScreen.X, targetPtScreen.Y + crossSize)
                End Using
            End If

            ' Durante lo stato 2 (rotazione), mostra la linea guida e il testo dell'angolo
            If _state = 2 Then
                ' Disegna il simbolo in preview (con le trasformazioni correnti)
                Try
                    ' During rotation the block's own Draw applies insertion point, scale and
                    ' rotation. Exceptions are swallowed so the guide line and angle label are
                    ' still drawn.
                    _block.Draw(g, vp, _insertPt, ScaleX, ScaleY, RotationDeg, False, 0.0, False, False)
                Catch
                End Try

                Dim insertScreen = vp.WorldToScreen(_insertPt)
                Dim currentScreen = vp.WorldToScreen(_currentPt)

                ' Disegna linea dal punto di inserimento al cursore
                Using rotationPen As New Pen(Color.FromArgb(180, Color.Cyan), 1.0F)
                    rotationPen.DashStyle = DashStyle.Dash
                    g.DrawLine(rotationPen, insertScreen, currentScreen)
                End Using

                ' Disegna punto di inserimento
                Using insertPen As New Pen(Color.Cyan, 1.0F)
                    Dim r As Single = 5
                    ' Draws a filled dot 5 pixels wide centred on the insertion point.
                    g.FillEllipse(Brushes.Cyan, insertScreen.X - r / 2.0F, insertScreen.Y - r / 2.0F, r, r)
                End Using

                ' Mostra angolo corrente accanto al cursore
                Dim angleText = $"{RotationDeg:0.0}°"
                Using font As New Font("Segoe UI", 9)
                    ' The label shows RotationDeg with one decimal, placed 10 pixels right of and
                    ' below the cursor so it does not sit under it.
                    g.DrawString(angleText, font, Brushes.Yellow, currentScreen.X + 10, currentScreen.Y + 10)
                End Using
            End If
        End Sub

        Public Overrides Sub Cancel()
            ' Clearing _block makes DrawPreview return early, and _state 0 makes the mouse
            ' handlers ignore input, before the base cancel runs.
            _state = 0 : _block = Nothing
            _canvas.Invalidate()
            MyBase.Cancel()
        End Sub

    End Class

End Namespace
