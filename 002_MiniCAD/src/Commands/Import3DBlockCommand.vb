Imports MiniCAD.Drawing
Imports MiniCAD.Entities

Namespace MiniCAD.Commands

    ' ───────────────────────────────────────────────────────────────────────────
    ' Import 3D_BLOCK — importazione di wireframe 3D da file DWG/DXF.
    '
    ' Flusso:
    '   1. Apre una file dialog per scegliere il file
    '   2. Importa le entità 3D tramite DwgImporter con Allow3DEntities = True
    '   3. Registra le nuove BlockDefinition nel documento (le sotto-definizioni
    '      sono aggiunte senza sovrascrivere quelle già esistenti)
    '   4. Entra in modalità inserimento: segue il mouse con un'anteprima e una
    '      croce cyan, al click inserisce un BlockReference sullo strato "3D-WIRE"
    '
    ' Tasti durante il posizionamento:
    '   Esc — annulla
    '   R   — ruota di 15°
    '   +   — aumenta scala X e Y di 0.1
    '   -   — diminuisce scala X e Y di 0.1
    ' ───────────────────────────────────────────────────────────────────────────
    Public Class Import3DBlockCommand
        Inherits CommandBase

        Private Const WireLayer As String = "3D-WIRE"

        Public Property ScaleX As Double = 1.0
        Public Property ScaleY As Double = 1.0
        Public Property RotationDeg As Double = 0.0

        Private _block As BlockDefinition = Nothing
        Private _currentPt As PointF
        ''' <summary>
        ''' Mouse moves, clicks and the preview act only in state 1.
        ''' </summary>
        Private _state As Integer = 0   ' 0 = inattivo, 1 = posizionamento

        Public Sub New(canvas As DrawingCanvas)
            MyBase.New(canvas)
        End Sub

        ' ── Activate ─────────────────────────────────────────────────────────

        Public Overrides Sub Activate()
            MyBase.Activate()
            ' Every activation starts from a clean state, so rotation and scale from an earlier
            ' placement do not carry over.
            _state = 0
            _block = Nothing
            ScaleX = 1.0 : ScaleY = 1.0 : RotationDeg = 0.0

            Try
                ' 1. Apri file dialog
                Dim dlg = New OpenFileDialog()
                dlg.Filter = MiniCAD.Localization.Loc.T("Import3DBlockCommand_Filter_Dwg3D") & "|*.dwg;*.dxf|" & MiniCAD.Localization.Loc.T("Import3DBlockCommand_Filter_AllFiles") & "|*.*"
                dlg.Title = MiniCAD.Localization.Loc.T("Import3DBlockCommand_Caption_Import3D")
                If dlg.ShowDialog() <> DialogResult.OK Then
                    Cancel() : Return
                End If

                Dim filePath As String = dlg.FileName

                ' 2. Importa in un DrawingDocument temporaneo.
                ' Non passiamo targetBlockName → l'importer carica le BlockDefinition
                ' condivise nel tempDoc.Blocks (senza sovrascrivere quelle nel documento).
                Dim tempDoc = New DrawingDocument()
                Dim importer = New DXF.DwgImporter() With {.Allow3DEntities = True}
                Dim ok = importer.Import(filePath, tempDoc, Nothing)

                If Not ok Then
                    Cancel() : Return
                End If

                ' 3. Cerca le entità da importare: prima le radici, poi fallback su *Model_Space
                Dim importableEnts As List(Of EntityBase) = tempDoc.Entities
                If importableEnts.Count = 0 Then
                    For Each kvp In tempDoc.Blocks
                        ' The fallback matches the model space name ignoring case and stops at the
                        ' first match. If that list is empty too, the check below cancels.
                        If kvp.Key.Equals("*Model_Space", StringComparison.OrdinalIgnoreCase) Then
                            importableEnts = kvp.Value.Entities
                            Exit For
                        End If
                    Next
                End If

                If importableEnts.Count = 0 Then
                    MessageBox.Show(MiniCAD.Localization.Loc.T("Import3DBlockCommand_Msg_NoImportableEntities"), _
                                    MiniCAD.Localization.Loc.T("Import3DBlockCommand_Caption_Import3D"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Cancel() : Return
                End If

                ' 4. Assicura che lo strato "3D-WIRE" esista nel documento
                Document.EnsureLayer(WireLayer)
                ' If EnsureLayer did not register the key, the layer is created here in cyan.
                If Not Document.Layers.ContainsKey(WireLayer) Then
                    Document.Layers(WireLayer) = New LayerInfo(WireLayer) With {.Color = Color.Cyan}
                End If

                ' 5. Aggiunge le sotto-definizioni di blocco nel documento (senza sovrascrivere)
                For Each kvp In tempDoc.Blocks
                    ' Names already in the document are skipped: the existing definition stays,
                    ' and the imported one is neither moved to the wire layer nor added.
                    If Not kvp.Key.Equals("*Model_Space", StringComparison.OrdinalIgnoreCase) AndAlso Not kvp.Key.Equals("*Paper_Space", StringComparison.OrdinalIgnoreCase) Then
                        If Not Document.Blocks.ContainsKey(kvp.Key) Then
                            ' Assegna lo strato 3D-WIRE alle entità del sub-block
                            AssignLayer(kvp.Value.Entities)
                            Document.AddBlock(kvp.Value)
                        End If
                    End If
                Next

                ' 6. Crea la definizione blocco principale con le entità importate
                Dim blockName As String = UniqueBlockName(
                    System.IO.Path.GetFileNameWithoutExtension(filePath))
                ' The block's base point is the file's own insertion base.
                Dim insertionBase As PointF = tempDoc.InsertionBase

                Dim import3DBlock = New BlockDefinition(blockName) With {.BasePoint = insertionBase}

                For Each srcEnt In importableEnts
                    ' Each entity is cloned so the block shares no objects with tempDoc. Every
                    ' top-level entity goes onto the wire layer, whatever its source layer.
                    Dim c = srcEnt.Clone()
                    c.Layer = WireLayer
                    ' Se è un BlockReference senza definizione collegata, usa la definizione
                    ' caricata in tempDoc o in Document (sub-block condivisi già importati).
                    If TypeOf c Is BlockReference Then
                        Dim br = CType(c, BlockReference)
                        ' tempDoc is searched before Document, so when a name exists in both, the
                        ' reference binds to the definition read from the file, which step 5 did
                        ' not add to the document.
                        If br.Definition Is Nothing Then
                            Dim refName = br.BlockName
                            If tempDoc.Blocks.ContainsKey(refName) Then
                                br.Definition = tempDoc.Blocks(refName)
                            ElseIf Document.Blocks.ContainsKey(refName) Then
                                br.Definition = Document.Blocks(refName)
                            End If
                        End If
                    End If
                    import3DBlock.AddEntity(c)
                Next

                ' The definition is registered before placement, so Cancel clears _block but
                ' leaves the definition in Document.Blocks.
                Document.AddBlock(import3DBlock)

                ' 7. Entra in modalità “in aggancio al mouse”
                _block = import3DBlock
                ' The preview starts at the canvas centre so it is visible before the first mouse
                ' move.
                _currentPt = _canvas.Viewport.ScreenToWorld(_canvas.Width / 2.0, _canvas.Height / 2.0)
                _state = 1

                ' The count shown covers top-level entities only, not those inside sub-blocks.
                SetPrompt(MiniCAD.Localization.Loc.T("Import3DBlockCommand_Prompt_Ready", blockName, importableEnts.Count))
                _canvas.InvalidateScene()

            Catch ex As Exception
                MessageBox.Show(MiniCAD.Localization.Loc.T("Import3DBlockCommand_Msg_Error", ex.Message), _
                                MiniCAD.Localization.Loc.T("Import3DBlockCommand_Caption_Import3D"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                Cancel()
            End Try
        End Sub

        ' ── Mouse ─────────────────────────────────────────────────────────────

        Public Overrides Sub OnMouseMove(e As MouseEventArgs, worldPt As PointF)
            If _state = 1 Then
                _currentPt = worldPt
                _canvas.Invalidate()
            End If
        End Sub

        Public Overrides Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF)
            If _state <> 1 OrElse e.Button <> MouseButtons.Left Then Return

            Try
                ' The reference is placed at the click point, with the scale and rotation in
                ' effect at that moment.
                Dim br As New BlockReference(_block.Name, worldPt) With {
                    .ScaleX = ScaleX, .ScaleY = ScaleY, .RotationDeg = RotationDeg,
                    .Layer = WireLayer
                }
                br.Definition = _block
                Document.AddEntity(br)
                _canvas.InvalidateScene()
                ' Only one placement per activation: the command finishes after the first click.
                Finish()
            Catch ex As Exception
                MessageBox.Show(MiniCAD.Localization.Loc.T("Import3DBlockCommand_Msg_Error", ex.Message), _
                                MiniCAD.Localization.Loc.T("Import3DBlockCommand_Caption_Import3D"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                Cancel()
            End Try
        End Sub

        Public Overrides Sub OnMouseUp(e As MouseEventArgs, worldPt As PointF)
            ' nessuna azione
        End Sub

        Public Overrides Sub OnKeyDown(e As KeyEventArgs)
            If e.KeyCode = Keys.Escape Then
                Cancel()
            ElseIf e.KeyCode = Keys.R Then
                ' Mod keeps the angle in [0, 360). From 345, one press gives 0, so 24 presses make
                ' a full turn.
                RotationDeg = (RotationDeg + 15.0) Mod 360.0
                _canvas.Invalidate()
            ElseIf e.KeyCode = Keys.Oemplus OrElse e.KeyCode = Keys.Add Then
                ' Both scales move together and stay within [0.1, 100]. The main keyboard and
                ' numeric keypad keys act the same. From 1.0, nine presses of minus reach about
                ' 0.1, and further presses stay there.
                ScaleX = Math.Min(ScaleX + 0.1, 100.0)
                ScaleY = Math.Min(ScaleY + 0.1, 100.0)
                _canvas.Invalidate()
            ElseIf e.KeyCode = Keys.OemMinus OrElse e.KeyCode = Keys.Subtract Then
                ScaleX = Math.Max(ScaleX - 0.1, 0.1)
                ScaleY = Math.Max(ScaleY - 0.1, 0.1)
                _canvas.Invalidate()
            End If
        End Sub

        ' ── Anteprima ─────────────────────────────────────────────────────────

        Public Overrides Sub DrawPreview(g As Graphics, vp As Viewport)
            If _state <> 1 OrElse _block Is Nothing Then Return

            ' Disegna il blocco in anteprima
            _block.Draw(g, vp, _currentPt, ScaleX, ScaleY, RotationDeg, False, 0.0, False, False)

            ' Croce di posizionamento cyan
            Dim ptS = vp.WorldToScreen(_currentPt)
            Using crossPen = New Pen(Color.Cyan, 1.0F)
                ' The size is in screen pixels, so each arm of the cross stays 12 pixels long at
                ' any zoom.
                Dim sz As Single = 12
                g.DrawLine(crossPen, ptS.X - sz, ptS.Y, ptS.X + sz, ptS.Y)
                g.DrawLine(crossPen, ptS.X, ptS.Y - sz, ptS.X, ptS.Y + sz)
            End Using
        End Sub

        ' ── Cancel ────────────────────────────────────────────────────────────

        Public Overrides Sub Cancel()
            ' State is cleared before the base Cancel, and the invalidate erases the preview.
            _state = 0
            _block = Nothing
            _canvas.Invalidate()
            MyBase.Cancel()
        End Sub

        ' ── Helpers ────────────────────────────────────────────────────────────

        Private Shared Sub AssignLayer(entities As List(Of EntityBase))
            ' Entities are changed in place, not copied.
            For Each e In entities
                e.Layer = WireLayer
            Next
        End Sub

        Private Function UniqueBlockName(baseName As String) As String
            Dim candidate = baseName & "_3D"
            ' Example: for the base name "chair" the candidates are chair_3D, then chair_3D_1,
            ' chair_3D_2 and so on, until a free one is found.
            If Not Document.Blocks.ContainsKey(candidate) Then Return candidate
            Dim i = 1
            Do
                candidate = baseName & "_3D_" & i.ToString()
                If Not Document.Blocks.ContainsKey(candidate) Then Return candidate
                i += 1
            Loop
        End Function

    End Class

End Namespace
