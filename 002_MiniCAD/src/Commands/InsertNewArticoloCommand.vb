' Lets the user pick a DWG file, imports it into a scratch document, wraps its entities in a new
' uniquely named block definition, and then places a reference to it in two clicks. The first
' click fixes the insertion point and the second fixes the rotation, taken from the cursor
' direction. Activate does the import and moves _state to 1, OnMouseMove and DrawPreview follow
' the cursor, and OnMouseDown advances the state and finally adds the block and its reference to
' the active document. After insertion, CompileAndSaveArticolo asks for the article fields and
' stores the model in the reference's first attribute. When the offers setting is on, it can also
' export the exploded block as a prefixed DWG and record the article through either a web API or a
' SQL Server connection.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Windows.Forms
Imports MiniCAD.Colors
Imports MiniCAD.Drawing
Imports MiniCAD.DXF
Imports MiniCAD.Entities
Imports MiniCAD.Enums
Imports MiniCAD.Forms
Imports MiniCAD.Interfaces
Imports MiniCAD.Localization
Imports MiniCADLicensing
Imports MiniCAD.Licensing
Imports MiniCAD.Utils

Namespace MiniCAD.Commands

    ''' <summary>
    ''' Placement runs as a small state machine driven by the canvas events: Activate sets it up,
    ''' the mouse handlers advance it, and Cancel or Finish end it.
    ''' </summary>
    Public Class InsertNewArticoloCommand
        Inherits CommandBase

        ' ── Public: parametri di inserimento (usati anche dal form parametri) ────

        ''' <summary>Scala X corrente per l'inserimento.</summary>
        Public Property ScaleX As Double = 1.0

        ''' <summary>Scala Y corrente per l'inserimento.</summary>
        Public Property ScaleY As Double = 1.0

        ''' <summary>Rotazione corrente in gradi.</summary>
        Public Property RotationDeg As Double = 0.0

        ' ── Private state ─────────────────────────────────────────────────────────
        Private _block As BlockDefinition = Nothing
        ''' <summary>
        ''' Full path of the chosen DWG; its file name without extension seeds the fields dialog
        ''' after insertion.
        ''' </summary>
        Private _sourceDwgPath As String = String.Empty
        ''' <summary>
        ''' Last cursor position in world units; during placement it is where the block base point
        ''' is drawn, during rotation it is the far end of the angle guide.
        ''' </summary>
        Private _currentPt As PointF
        ''' <summary>
        ''' Fixed by the first left click; it is the insertion point of the final reference and the
        ''' centre from which the rotation angle is measured.
        ''' </summary>
        Private _insertPt As PointF
        ''' <summary>
        ''' Only the mouse handlers, Escape and Cancel change it; any value other than 1 or 2 makes
        ''' the mouse and preview handlers do nothing.
        ''' </summary>
        Private _state As Integer = 0   ' 0=idle  1=placement  2=rotation

        ' Prefisso applicato al nome file quando si salva il blocco su disco.
        Private Const Blk2DPrefix As String = "b2D_"

        ' ── Constructor ────────────────────────────────────────────────────────────
        Public Sub New(canvas As DrawingCanvas)
            MyBase.New(canvas)
        End Sub

        ' ══ Activation ══════════════════════════════════════════════════════════════
        Public Overrides Sub Activate()
            MyBase.Activate()
            ' Everything is reset before the file browser opens, so a block or scale left from a
            ' previous run never reaches the preview, even if the user cancels at once.
            _state = 0
            _block = Nothing
            _sourceDwgPath = String.Empty
            ScaleX = 1.0
            ScaleY = 1.0
            RotationDeg = 0.0

            ' ── Select DWG file ───────────────────────────────────────────────────
            Dim dwgPath As String
            Using browser As New DwgFileBrowserForm()
                ' A dismissed dialog or a blank selection ends the command through Cancel before
                ' any document is touched.
                If browser.ShowDialog(_canvas.FindForm()) <> DialogResult.OK OrElse
                   String.IsNullOrWhiteSpace(browser.SelectedFilePath) Then
                    Cancel() : Return
                End If
                dwgPath = browser.SelectedFilePath
            End Using
            _sourceDwgPath = dwgPath

            ' ── Import DWG into a temporary document ──────────────────────────────
            Try
                ' Checking existence here gives a clear message instead of leaving the failure to
                ' the importer.
                If Not File.Exists(dwgPath) Then
                    MessageBox.Show(
                        Loc.T("InsertNewArticoloCommand_Msg_FileNotFound", dwgPath),
                        Loc.T("InsertNewArticoloCommand_Title"),
                        MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Cancel() : Return
                End If

                ' Importing into a throwaway document keeps the active drawing unchanged until
                ' block names are merged below; a False result from Import cancels without a
                ' message here.
                Dim tmpDoc As New DrawingDocument()
                Dim importer As New DwgImporter() With {.Allow3DEntities = True}
                If Not importer.Import(dwgPath, tmpDoc, Nothing) Then
                    Cancel() : Return
                End If

                ' Primary entity source: top-level Entities → *Model_Space fallback
                Dim importedEntities As List(Of EntityBase) = tmpDoc.Entities

                ' When there are no top-level entities, the entity list of the *Model_Space block
                ' is used instead, with the name compared without regard to case.
                If importedEntities.Count = 0 Then
                    For Each bKv As KeyValuePair(Of String, BlockDefinition) In tmpDoc.Blocks
                        If bKv.Key.Equals("*Model_Space", StringComparison.OrdinalIgnoreCase) Then
                            importedEntities = bKv.Value.Entities
                            Exit For
                        End If
                    Next
                End If

                ' Both sources empty means there is nothing to build a block from, so the command
                ' stops.
                If importedEntities.Count = 0 Then
                    MessageBox.Show(
                        Loc.T("InsertNewArticoloCommand_Msg_NoImportableEntities"),
                        Loc.T("InsertNewArticoloCommand_Title"),
                        MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Cancel() : Return
                End If

                ' ── Register named blocks from the temp doc into the active doc ───
                For Each bKv As KeyValuePair(Of String, BlockDefinition) In tmpDoc.Blocks
                    ' Layout blocks are skipped. A name the active document already holds keeps
                    ' its existing definition, and the imported definition of that name is dropped
                    ' rather than replacing it.
                    If bKv.Key.Equals("*Model_Space", StringComparison.OrdinalIgnoreCase) OrElse bKv.Key.Equals("*Paper_Space", StringComparison.OrdinalIgnoreCase) Then Continue For
                    If Not Document.Blocks.ContainsKey(bKv.Key) Then
                        Document.AddBlock(bKv.Value)
                    End If
                Next

                ' ── Calcola centro bounding box come offset di coordinate ────────────
                ' Solo per geometrie molto lontane dall'origine (oltre 50000 unità)
                ' il centro del riquadro viene usato come offset di traslazione.
                Dim centerOffset As New PointF(0, 0)
                ' Example: a bounding centre of (120000, 80000) exceeds the 50000 limit, so every
                ' clone is shifted by (-120000, -80000) and the geometry sits around the origin; a
                ' centre of (300, 40000) leaves the offset at zero and the coordinates unchanged.
                Dim rawBounds = CalcBoundingCenter(importedEntities)
                If Math.Abs(rawBounds.X) > 50000.0 OrElse Math.Abs(rawBounds.Y) > 50000.0 Then
                    centerOffset = rawBounds
                End If

                ' ── Create a named BlockDefinition from the imported entities ────────
                ' Il nome base deriva dal nome file DWG + un suffisso
                ' sequenziale (_1, _2, …) per garantire l'unicità nel documento.
                Dim baseName As String = UniqueBlockName(
                    Path.GetFileNameWithoutExtension(dwgPath))
                ' Punto base: angolo superiore sinistro delle geometrie,
                ' traslato dello stesso offset applicato alle primitive.
                Dim importedBasePt = CalcBoundingUpperLeft(importedEntities)
                ' The base point gets the same shift as the clones, so it stays on the geometry's
                ' corner: a corner at (120100, 80050) with the offset above becomes (100, 50).
                Dim ulOffset As New PointF(importedBasePt.X - centerOffset.X,
                                            importedBasePt.Y - centerOffset.Y)
                _block = New BlockDefinition(baseName) With {
                    .BasePoint = ulOffset
                }
                For Each ent In importedEntities
                    ' Entities are cloned before being moved or rebound, and only the clones are
                    ' added to the new block.
                    Dim clone = ent.Clone()
                    ' Trasla le primitive dell'offset calcolato sopra.
                    If centerOffset.X <> 0 OrElse centerOffset.Y <> 0 Then
                        clone.Move(-centerOffset.X, -centerOffset.Y)
                    End If
                    ' Resolve nested BlockReferences against the temp doc's block table
                    ' so that Block.Draw() can render them during preview/placement.
                    If TypeOf clone Is BlockReference Then
                        Dim nestedBr = DirectCast(clone, BlockReference)
                        ' Only references still lacking a definition are bound; a name found in
                        ' neither table leaves the definition as Nothing.
                        If nestedBr.Definition Is Nothing Then
                            Dim nestedName = nestedBr.BlockName
                            ' Nested references look in the active document first, so a name it
                            ' already held binds to the definition it kept above.
                            If Document.Blocks.ContainsKey(nestedName) Then
                                nestedBr.Definition = Document.Blocks(nestedName)
                            ElseIf tmpDoc.Blocks.ContainsKey(nestedName) Then
                                nestedBr.Definition = tmpDoc.Blocks(nestedName)
                            End If
                        End If
                    End If
                    _block.AddEntity(clone)
                Next

                ' The cursor starts at the world point under the canvas centre, so the preview is
                ' visible before the first mouse move.
                _currentPt = _canvas.Viewport.ScreenToWorld(_canvas.Width / 2, _canvas.Height / 2)
                _state = 1

                ' The count in the prompt is of top-level imported entities, not of those held
                ' inside nested blocks.
                SetPrompt(Loc.T("InsertNewArticoloCommand_Prompt_Insert", baseName, importedEntities.Count))
                _canvas.InvalidateScene()

            Catch ex As Exception
                ' Any failure during import or block building ends the command with an error
                ' message through Cancel, which also clears the partly built block.
                MessageBox.Show(
                    Loc.T("InsertNewArticoloCommand_Msg_Error", ex.Message),
                    Loc.T("InsertNewArticoloCommand_Title"),
                    MessageBoxButtons.OK, MessageBoxIcon.Error)
                Cancel()
            End Try
        End Sub

        ' ── Mouse move ────────────────────────────────────────────────────────────
        Public Overrides Sub OnMouseMove(e As MouseEventArgs, worldPt As PointF)
            ' During placement the preview simply follows the cursor; in state 0 movement is
            ' ignored.
            If _state = 1 Then
                _currentPt = worldPt
                _canvas.Invalidate()
            ElseIf _state = 2 Then
                _currentPt = worldPt
                Dim dx As Double = worldPt.X - _insertPt.X
                Dim dy As Double = worldPt.Y - _insertPt.Y
                ' When the cursor sits exactly on the insertion point the direction is undefined,
                ' so the previous RotationDeg is kept.
                If dx <> 0 OrElse dy <> 0 Then
                    ' Atan2 gives the angle from the positive X axis in the range -180 to 180
                    ' degrees: dx = 10, dy = 10 gives 45.
                    Dim deg = Math.Atan2(dy, dx) * 180.0 / Math.PI
                    If (Control.ModifierKeys And Keys.Shift) = Keys.Shift Then
                        ' Holding Shift snaps to multiples of 45: 52 degrees gives 52/45 = 1.16,
                        ' rounded to 1, so 45; Math.Round rounds halves to even by default, so
                        ' 22.5 gives 0.
                        deg = Math.Round(deg / 45.0) * 45.0
                    End If
                    RotationDeg = deg
                End If
                _canvas.Invalidate()
            End If
        End Sub

        ' ── Mouse down ────────────────────────────────────────────────────────────
        Public Overrides Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF)
            ' Only the left button advances the command.
            If e.Button <> MouseButtons.Left Then Return
            If _state = 1 Then
                ' The cursor point is set to the click as well, so the angle guide starts with
                ' zero length.
                _insertPt = worldPt : _currentPt = worldPt
                _state = 2
                SetPrompt(Loc.T("InsertNewArticoloCommand_Prompt_Rotate"))
                _canvas.Invalidate()
            ElseIf _state = 2 Then
                Try
                    ' The reference always goes on layer 2D-WIRE, created if missing. The new
                    ' definition is added only now, so cancelling during placement or rotation
                    ' never puts it in the document.
                    Document.EnsureLayer("2D-WIRE")
                    Document.AddBlock(_block)
                    Dim br As New BlockReference(_block.Name, _insertPt)
                    br.ScaleX = Me.ScaleX
                    br.ScaleY = Me.ScaleY
                    br.RotationDeg = Me.RotationDeg
                    ' The definition is assigned directly, so the new reference can draw without a
                    ' lookup by name.
                    br.Definition = _block
                    br.Layer = "2D-WIRE"
                    BlockUniqueCode.EnsureCode(br, False)
                    Document.AddEntity(br)
                    ' The reference is already in the document when the article dialogs open, so
                    ' cancelling them keeps it; an exception inside them lands in the Catch below.
                    _canvas.InvalidateScene()
                    ' Reset per permettere un nuovo inserimento senza riselezionare la DWG
                    _state = 0
                    ' ── Compila i campi dell'articolo ─────────────────────────────
                    CompileAndSaveArticolo(br)
                Catch ex As Exception
                    MessageBox.Show(
                        Loc.T("InsertNewArticoloCommand_Msg_Error", ex.Message),
                        Loc.T("InsertNewArticoloCommand_Title"),
                        MessageBoxButtons.OK, MessageBoxIcon.Error)
                Finally
                    ' Finish runs whether insertion and the dialogs succeeded or failed, ending
                    ' the command after one insertion.
                    Finish()
                End Try
            End If
        End Sub

        Public Overrides Sub OnMouseUp(e As MouseEventArgs, worldPt As PointF)
            ' no-op
        End Sub

        ' ── Key down: Esc / + / - ──────────────────────────────────────────
        Public Overrides Sub OnKeyDown(e As KeyEventArgs)
            ' Escape steps back from rotation to placement, keeping the current scale and angle;
            ' from placement or idle it cancels the whole command.
            If e.KeyCode = Keys.Escape Then
                If _state = 2 Then
                    _state = 1
                    SetPrompt(Loc.T("InsertNewArticoloCommand_Prompt_BackToPlacement"))
                    _canvas.Invalidate()
                Else
                    Cancel()
                End If
                Return
            ElseIf e.KeyCode = Keys.Add OrElse e.KeyCode = Keys.Oemplus Then
                ' Plus and minus change both scales together by 0.1, clamped to 0.1..100: at 99.95
                ' plus gives 100, and at 0.15 minus gives 0.1. The placement preview draws at 100
                ' percent, so the change only shows during rotation and on the final reference.
                ScaleX = Math.Min(ScaleX + 0.1, 100.0)
                ScaleY = Math.Min(ScaleY + 0.1, 100.0)
                _canvas.Invalidate()
            End If

            If e.KeyCode = Keys.Subtract OrElse e.KeyCode = Keys.OemMinus Then
                ScaleX = Math.Max(ScaleX - 0.1, 0.1)
                ScaleY = Math.Max(ScaleY - 0.1, 0.1)
                _canvas.Invalidate()
            End If
        End Sub

        ' ── Draw preview ──────────────────────────────────────────────────────────
        Public Overrides Sub DrawPreview(g As Graphics, vp As Viewport)
            If _block Is Nothing Then Return
            If _state = 1 Then
                ' Step 1: geometry moves with cursor at 100% size
                Dim basePt = vp.WorldToScreen(_block.BasePoint)
                Dim cursorSc = vp.WorldToScreen(_currentPt)
                Dim deltaX = cursorSc.X - basePt.X
                Dim deltaY = cursorSc.Y - basePt.Y
                Dim state = g.Save()
                Try
                    g.TranslateTransform(deltaX, deltaY)
                    For Each ent In _block.Entities
                        Try
                            ' A failing entity is skipped so the rest of the preview still draws.
                            ent.Draw(g, vp)
                        Catch
                        End Try
                    Next
                Finally
                    ' Restoring the saved graphics state removes the translation before the
                    ' outline and cross are drawn in plain screen coordinates.
                    g.Restore(state)
                End Try

                ' Draw bounding box outline
                Dim bb = _block.GetBoundingBox()
                If bb.HasValue Then
                    Dim bbRect = bb.Value
                    ' The world box is offset so its base point maps to the cursor. Min and Abs
                    ' normalise the corners because the world-to-screen mapping may invert Y,
                    ' which would otherwise give a negative height.
                    Dim tl = vp.WorldToScreen(_currentPt.X + bbRect.Left - _block.BasePoint.X, _currentPt.Y + bbRect.Top - _block.BasePoint.Y)
                    Dim br = vp.WorldToScreen(_currentPt.X + bbRect.Right - _block.BasePoint.X, _currentPt.Y + bbRect.Bottom - _block.BasePoint.Y)
                    Dim screenRect = New RectangleF(
                        Math.Min(tl.X, br.X),
                        Math.Min(tl.Y, br.Y),
                        Math.Abs(br.X - tl.X),
                        Math.Abs(br.Y - tl.Y)
                    )

                    Using dashPen As New Pen(Color.Cyan, 1) With {.DashStyle = DashStyle.Dot}
                        g.DrawRectangle(dashPen, screenRect.X, screenRect.Y, screenRect.Width, screenRect.Height)
                    End Using
                End If

                ' Draw insertion point for placement
                Using insertPen As New Pen(Color.Cyan, 1)
                    Dim sz = 12.0F
                    ' A 24-pixel cross marks the cursor, which is where the base point sits.
                    g.DrawLine(insertPen, cursorSc.X - sz, cursorSc.Y, cursorSc.X + sz, cursorSc.Y)
                    g.DrawLine(insertPen, cursorSc.X, cursorSc.Y - sz, cursorSc.X, cursorSc.Y + sz)
                End Using
            ElseIf _state = 2 Then
                ' Step 2: final scaled + rotated preview
                Try
                    ' This preview uses the same insertion point, scales and angle that the final
                    ' reference receives on the second click; a drawing failure is ignored.
                    _block.Draw(g, vp, _insertPt, ScaleX, ScaleY, RotationDeg, False, 0.0, False, False)
                Catch
                End Try

                Dim screenIns As PointF = vp.WorldToScreen(_insertPt)
                Dim screenCursor As PointF = vp.WorldToScreen(_currentPt)
                ' The dashed line from insertion point to cursor is the direction the angle is
                ' measured along.
                Using guidePen As New Pen(Color.FromArgb(180, Color.Cyan), 1) With {.DashStyle = DashStyle.Dash}
                    g.DrawLine(guidePen, screenIns, screenCursor)
                End Using

                Using pointPen As New Pen(Color.Cyan, 1)
                    Dim bulletSize As Single = 5.0F
                    g.FillEllipse(Brushes.Cyan, screenIns.X - bulletSize / 2, screenIns.Y - bulletSize / 2, bulletSize, bulletSize)
                End Using

                ' The angle is printed with one decimal beside the cursor.
                Dim angleText As String = $"{RotationDeg:0.0}°"
                Using font As New Font("Segoe UI", 9)
                    g.DrawString(angleText, font, Brushes.Yellow, screenCursor.X + 10, screenCursor.Y + 10)
                End Using
            End If
        End Sub

        ' ── Cancel ────────────────────────────────────────────────────────────────
        Public Overrides Sub Cancel()
            ' Clearing the block and path means a later DrawPreview returns at once and no stale
            ' geometry is drawn.
            _state = 0
            _block = Nothing
            _sourceDwgPath = String.Empty
            _canvas.Invalidate()
            MyBase.Cancel()
        End Sub

        ' ── Post-insert: campi articolo + salvataggio DWG blocco ─────────────
        Private Sub CompileAndSaveArticolo(br As BlockReference)
            Dim nomeFile As String = Path.GetFileNameWithoutExtension(_sourceDwgPath)

            ' ── passo 1: campi dell'articolo ──
            Using dlg As New NewArticoloFieldsDialog(nomeFile)
                ' Cancelling the fields dialog stops all later steps; the reference stays in the
                ' document with its first attribute unchanged.
                If dlg.ShowDialog(_canvas.FindForm()) <> DialogResult.OK Then Return

                ' The model code goes into the reference's first attribute, and the document is
                ' flagged modified so the change is saved.
                br.Attributes(0) = dlg.Modello
                Document.IsModified = True
                _canvas.InvalidateScene()

                ' ── passo 2 (opzionale): salvataggio su cartella DWG ──────────
                If MiniCAD.Drawing.AppSettings.UseAsOfferte Then
                    ' Both save questions are asked only when the offers setting is on; the result
                    ' of the DWG export feeds the record saved afterwards.
                    Dim saveCart As Boolean = False
                    If MessageBox.Show(
                            Loc.T("InsertNewArticoloCommand_Ask_SaveDwgFolder"),
                            Loc.T("InsertNewArticoloCommand_Caption_Extra"),
                            MessageBoxButtons.YesNo,
                            MessageBoxIcon.Question) = DialogResult.Yes Then
                        saveCart = True
                    End If
                    ' Stays Nothing when the user declines the DWG save, cancels the save dialog
                    ' or the export fails, and is then passed on unchanged to the extra-folder
                    ' save.
                    Dim acadBlk2DPath As String = Nothing
                    If saveCart Then
                        acadBlk2DPath = PromptSaveBlockDwg(br, dlg.Modello)
                    End If

                    ' ── Phase 3: optional extra folder save ───────────────────────────
                    If MessageBox.Show(
                            Loc.T("InsertNewArticoloCommand_Ask_SaveExtra"),
                            Loc.T("InsertNewArticoloCommand_Caption_Extra"),
                            MessageBoxButtons.YesNo,
                            MessageBoxIcon.Question) = DialogResult.Yes Then
                        Using folderDlg As New ExtraFolderPickerDialog()
                            If folderDlg.ShowDialog(_canvas.FindForm()) = DialogResult.OK Then
                                ' The description, dimensions and price-list fields from the same
                                ' fields dialog go into the record.
                                Dim extra As New MiniCADLicensing.AsOfferteRepository.ExtraArticoloData() With {
                                    .DbItaliano = dlg.DescrizioneBreve,
                                    .Larghezza = dlg.Larghezza,
                                    .Altezza = dlg.Altezza,
                                    .Profondita = dlg.Profondita,
                                    .Listino = dlg.Listino
                                }
                                SaveArticoloToExtra(folderDlg.DestFolderIdx, dlg.Modello, acadBlk2DPath, extra)
                            End If
                        End Using
                    End If
                End If
            End Using
        End Sub

        ' ── Save new articolo to the Extra folder ────────────────────────────────
        Private Sub SaveArticoloToExtra(destFolderIdx As Integer, modello As String, acadBlk2D As String, extra As MiniCADLicensing.AsOfferteRepository.ExtraArticoloData)
            ' Errors from either path are shown as a warning and not rethrown, so a failed save
            ' never removes the inserted reference.
            Try
                If AppSettings.AsOfferteUsesApi Then
                    ' ── API path ─────────────────────────────────────────────────
                    Dim lic = LicenseGate.CurrentLicense
                    ' The API path sends the folder index as chosen, including zero or less; only
                    ' the database path replaces such values with the extra root folder.
                    AcadSelectorApiClient.InsertExtraArticolo(
                        AppSettings.AsOfferteApiBaseUrl,
                        lic.ApiKey, lic.TableName, lic.CodiceCliente,
                        destFolderIdx, modello, 0, acadBlk2D, extra)
                Else
                    ' ── Database path ────────────────────────────────────────────
                    Using conn As New SqlClient.SqlConnection(AppSettings.AsOfferteConnectionString)
                        conn.Open()
                        Dim folderIdx = destFolderIdx
                        ' Zero or less means no folder was chosen, so the record goes to the extra
                        ' root folder, fetched or created on the same open connection.
                        If folderIdx <= 0 Then folderIdx = AsOfferteRepository.GetOrCreateExtraRootIdx(conn)
                        AsOfferteRepository.InsertArticolo(conn, folderIdx, modello, 0, acadBlk2D, extra)
                    End Using
                End If
            Catch ex As Exception
                MessageBox.Show(
                    Loc.T("InsertNewArticoloCommand_Msg_ExtraSaveFailed", ex.Message),
                    Loc.T("InsertNewArticoloCommand_Caption_Extra"),
                    MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Sub

        ' ── Optional 2D block DWG save ────────────────────────────────────────────
        ''' <summary>
        ''' Mostra un SaveFileDialog con la cartella dei blocchi (BlocksBasePath,
        ''' oppure "EXTRA" se non impostata) come cartella iniziale. Il nome file
        ''' proposto ha il prefisso "b2D_" + il modello. Esporta la geometria
        ''' esplosa del blocco e restituisce il percorso relativo del file salvato,
        ''' oppure Nothing se l'operazione viene annullata o fallisce.
        ''' </summary>
        Private Function PromptSaveBlockDwg(br As BlockReference, modello As String) As String
            Dim base2D = AppSettings.BlocksBasePath
            ' With no configured blocks path, the relative folder EXTRA is used, which resolves
            ' against the current working directory.
            Dim folder2D As String = If(String.IsNullOrWhiteSpace(base2D), "EXTRA", base2D)

            Dim owner As System.Windows.Forms.IWin32Window = _canvas.FindForm()

            Using dlg As New SaveFileDialog()
                dlg.Title = Loc.T("InsertNewArticoloCommand_Dlg_SaveDwgTitle")
                dlg.Filter = Loc.T("InsertNewArticoloCommand_Filter_Dwg") & "|*.dwg"
                dlg.DefaultExt = "dwg"
                dlg.AddExtension = True
                dlg.OverwritePrompt = True
                ' Example: model "Tav/01" becomes "b2D_Tav_01.dwg", since the slash is not valid
                ' in a Windows file name.
                dlg.FileName = Blk2DPrefix & MakeSafeFileName(modello) & ".dwg"
                If Not String.IsNullOrWhiteSpace(folder2D) Then
                    ' SaveFileDialog richiede una directory esistente in
                    ' InitialDirectory: se manca viene creata.
                    Try
                        If Not Directory.Exists(folder2D) Then
                            Directory.CreateDirectory(folder2D)
                        End If
                        dlg.InitialDirectory = folder2D
                    Catch
                        ' Ignora: l'utente potrà comunque scegliere un'altra cartella
                    End Try
                End If

                If dlg.ShowDialog(owner) <> DialogResult.OK Then Return Nothing
                ' If the user removed the prefix, the prefixed path differs from the chosen one.
                ' When that prefixed file already exists, the dialog is shown again with that name
                ' so its overwrite prompt can confirm it. The loop ends once the chosen name
                ' already carries the prefix or the prefixed file does not exist.
                Dim finalPath = EnsureBlk2DPrefix(dlg.FileName)
                While Not String.Equals(finalPath, dlg.FileName, StringComparison.OrdinalIgnoreCase) AndAlso File.Exists(finalPath)
                    dlg.FileName = finalPath
                    If dlg.ShowDialog(owner) <> DialogResult.OK Then Return Nothing
                    finalPath = EnsureBlk2DPrefix(dlg.FileName)
                End While

                ' Explode the single BlockReference into its primitive entities.
                Dim explodedEnts As List(Of EntityBase)
                If Not br.Definition Is Nothing Then
                    ' The definition is exploded at the origin with unit scale and no rotation, so
                    ' the DWG holds the block's own geometry on the reference's layer rather than
                    ' the placed, scaled copy.
                    explodedEnts = br.Definition.Explode(
                        PointF.Empty, 1.0, 1.0, 0.0,
                        br.Layer, 0.0, False)
                Else
                    ' Fallback: export the BlockReference itself.
                    explodedEnts = New List(Of EntityBase) From {br}
                End If
                ' A failed export returns Nothing, so no DWG path is recorded for the article.
                If Not MiniCAD.DXF.DrawingExporter.ExportDwg(
                                     explodedEnts, Document, finalPath, owner) Then
                    Return Nothing
                End If
                ' The path is made relative to the configured blocks path, not to the EXTRA
                ' fallback folder.
                Return MakeAcadBlk2DRelative(base2D, finalPath)
            End Using
        End Function

        ''' <summary>
        ''' Garantisce che il nome file inizi col prefisso Blk2DPrefix.
        ''' Se l'utente lo cancella nel dialog, lo ri-aggiunge.
        ''' </summary>
        Private Shared Function EnsureBlk2DPrefix(fullPath As String) As String
            Dim dir = Path.GetDirectoryName(fullPath)
            Dim fn = Path.GetFileName(fullPath)
            ' The prefix check ignores case, so "B2D_x.dwg" is kept as is, while "C:\X\Tavolo.dwg"
            ' becomes "C:\X\b2D_Tavolo.dwg".
            If Not fn.StartsWith(Blk2DPrefix, StringComparison.OrdinalIgnoreCase) Then
                fn = Blk2DPrefix & fn
            End If
            ' A bare file name with no directory is returned without combining.
            Return If(String.IsNullOrEmpty(dir), fn, Path.Combine(dir, fn))
        End Function

        ''' <summary>
        ''' Calcola il path relativo del file salvato rispetto a base2D.
        ''' Se fullPath inizia con base2D ne toglie il prefisso,
        ''' altrimenti restituisce la parte che segue "\2D\", o il solo nome file.
        ''' Esempio: base2D="C:\Blocchi\2D",
        '''          full="C:\Blocchi\2D\Piano\b2D_X.dwg"
        '''          -> "Piano\b2D_X.dwg".
        ''' </summary>
        Private Shared Function MakeAcadBlk2DRelative(base2D As String, fullPath As String) As String
            Dim baseTrim = If(base2D, "").TrimEnd("\"c, "/"c)
            ' The character right after the base must be a separator, so base "C:\Blocchi\2D" does
            ' not match "C:\Blocchi\2D_old\x.dwg"; that path has no "\2D\" segment either, so the
            ' result is "x.dwg".
            If baseTrim.Length > 0 AndAlso fullPath.Length > baseTrim.Length AndAlso
               (fullPath(baseTrim.Length) = "\"c OrElse fullPath(baseTrim.Length) = "/"c) AndAlso
               fullPath.StartsWith(baseTrim, StringComparison.OrdinalIgnoreCase) Then
                Return fullPath.Substring(baseTrim.Length).TrimStart("\"c, "/"c)
            End If
            ' fallback: se il path contiene "\2D\" restituisce quanto segue
            Dim i As Integer = fullPath.LastIndexOf("\2D\", StringComparison.OrdinalIgnoreCase)
            ' The last "\2D\" segment is used: an empty base with "D:\Lib\2D\Sedie\b2D_A.dwg"
            ' gives "Sedie\b2D_A.dwg".
            If i >= 0 Then
                Return fullPath.Substring(i + "\2D\".Length).TrimStart("\"c, "/"c)
            End If
            Return Path.GetFileName(fullPath)
        End Function

        ''' <summary>Rende un nome adatto a un nome file (sostituisce i caratteri non validi).</summary>
        Private Shared Function MakeSafeFileName(name As String) As String
            Dim s = If(name, "").Trim()
            ' A null or blank name falls back to "blocco", so the suggested file name is never
            ' just the prefix.
            If String.IsNullOrEmpty(s) Then Return "blocco"
            For Each c In Path.GetInvalidFileNameChars()
                s = s.Replace(c, "_"c)
            Next
            Return s
        End Function

        ' ── Unique block name ────────────────────────────────────────────────────
        Private Function UniqueBlockName(baseName As String) As String
            ' The plain name is tried first, then suffixes from _1 upward: with "Tavolo" and
            ' "Tavolo_1" taken, the result is "Tavolo_2". Uniqueness is checked against the active
            ' document only, at import time.
            If Not Document.Blocks.ContainsKey(baseName) Then Return baseName
            Dim n = 1
            While Document.Blocks.ContainsKey(baseName & "_" & n.ToString())
                n += 1
            End While
            Return baseName & "_" & n.ToString()
        End Function

        ' ── Bounding-box helpers ────────────────────────────────────────────────
        ''' <summary>Angolo superiore sinistro del riquadro delle sole entità geometriche.</summary>
        Private Shared Function CalcBoundingUpperLeft(entities As List(Of EntityBase)) As PointF
            Dim bb As RectangleF? = Nothing
            For Each ent As EntityBase In entities
                Dim et = ent.EntityType()
                ' Only lines, circles, arcs and lightweight polylines count, so text, references
                ' and other types do not move the base point.
                If et = "LINE" OrElse et = "CIRCLE" OrElse
                   et = "ARC" OrElse et = "LWPOLYLINE" Then
                    bb = EntityBase.UnionBounds(bb, ent.GetBoundingBox())
                End If
            Next
            If bb IsNot Nothing Then
                ' X is the left edge and Y + Height is the maximum Y edge: a box at X=100, Y=20
                ' with Height=50 gives (100, 70).
                Return New PointF(CSng(bb.Value.X),
                                     CSng(bb.Value.Y + bb.Value.Height))
            End If
            ' When no counted entity is present, the origin becomes the base point.
            Return New PointF(0, 0)
        End Function

        Private Shared Function CalcBoundingCenter(
                entities As List(Of EntityBase)) As PointF
            Dim bb As RectangleF? = Nothing
            For Each ent As EntityBase In entities
                ' Unlike the corner helper, every entity type counts here, each box merged into
                ' the running total through UnionBounds.
                bb = EntityBase.UnionBounds(bb, ent.GetBoundingBox())
            Next
            If bb IsNot Nothing Then
                Return New PointF(CSng(bb.Value.X + bb.Value.Width / 2),
                                     CSng(bb.Value.Y + bb.Value.Height / 2))
            End If
            ' With no box at all the centre is the origin, which stays under the 50000 limit and
            ' so never triggers the recentring shift.
            Return New PointF(0, 0)
        End Function

    End Class

End Namespace
