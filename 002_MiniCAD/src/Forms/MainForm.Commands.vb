' Handles the main window's menu and toolbar commands: opening, saving and exporting drawings,
' clipboard copy and paste, undo and redo, selection, view and render modes, grid and snap
' toggles, and starting interactive editing commands. Every handler works on the shared canvas
' field and its Document and reports outcomes on the prompt status label. Handlers also read or
' update the optional user settings object, which may be Nothing and is checked at each use.
' Saving converges on SaveToFile, the only method here that both records the file name and clears
' the modified flag, and OnOpen depends on that to know whether its save-first step succeeded.
' Interactive operations are handed to the canvas through StartCommand, so this code only creates
' and configures each command.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.IO
Imports DevExpress.XtraBars
Imports MiniCAD.Commands
Imports MiniCAD.Drawing
Imports MiniCAD.DXF
Imports MiniCAD.Entities
Imports MiniCAD.Licensing

Namespace MiniCAD.Forms
Partial Public Class MainForm
    Inherits Form


    ' ==================== Campi ====================

    ' Canvas

    ' Status bar

    ' Toggle griglia/snap

    ' Impostazioni utente


    ' ==================== File: Apri ====================

    Private Sub OnOpen(sender As Object, e As EventArgs)

        ' --- Chiedi se salvare il corrente ---
        If _canvas.Document.IsModified Then
            ' Asking first keeps the open from silently discarding edits; the three-way answer
            ' decides whether to save, continue without saving, or stop.
            Dim result = MessageBox.Show(
                Localization.Loc.T("MainForm_Msg_UnsavedChangesOpen"),
                Localization.Loc.T("MainForm_Dialog_OpenTitle"),
                MessageBoxButtons.YesNoCancel,
                MessageBoxIcon.Question)

            If result = DialogResult.Yes Then
                OnSave(sender, e)
                ' OnSave can end with the document still modified: demo mode blocks it, the save
                ' dialog is cancelled, or SaveToFile throws or the DWG export returns False. In
                ' each case IsModified stays True, so checking it again is how the open learns
                ' that the save did not happen and stops.
                If _canvas.Document.IsModified Then Return
            End If
            ' Cancel, or a save that did not complete, stops the open; No continues without saving.
            If result = DialogResult.Cancel Then Return
        End If

        ' --- Dialog di apertura ---
        Using dlg As New OpenFileDialog()
            dlg.Filter = Localization.Loc.T("MainForm_Dialog_DwgDxfFilter")
            dlg.Title = Localization.Loc.T("MainForm_Dialog_OpenFileTitle")

            ' Only a confirmed dialog loads a file; cancelling leaves the current document as it
            ' is.
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                LoadFileIntoDocument(dlg.FileName)
            End If
        End Using

    End Sub

    ''' <summary>
    ''' Carica un file (DXF o DWG) nel documento corrente.
    ''' </summary>
    Private Sub LoadFileIntoDocument(filePath As String)

        ' Any exception from the reader or importer is caught below and shown as a message, and
        ' Finally restores the cursor whether or not loading succeeded.
        Try
            Cursor = Cursors.WaitCursor

            Dim success As Boolean = False

            ' The choice is by extension only: a path ending in .dxf, in any letter case, takes
            ' the native reader, and every other path, whatever its extension, goes to the DWG
            ' importer.
            If filePath.EndsWith(".dxf", StringComparison.OrdinalIgnoreCase) Then
                ' ---- File DXF → reader nativo ----
                Dim reader As New DxfReader() With {.Allow3DEntities = True}

                ' The reader fills the canvas's current Document rather than returning a new one,
                ' and success is assumed once ReadFile returns without throwing.
                reader.ReadFile(filePath, _canvas.Document)

                _canvas.Document.FileName = filePath
                success = True

            Else
                ' ---- File DWG → importer ----
                Dim importer As New DwgImporter() With {.Allow3DEntities = True}
                ' The importer reports its outcome as a Boolean and receives the form as its third
                ' argument; a False result skips all the follow-up steps below without any message
                ' from this method.
                success = importer.Import(filePath, _canvas.Document, Me)
            End If

            ' The follow-up runs only on success, so a failed import leaves the title, zoom, unit
            ' and scale combos and recent files untouched.
            If success Then
                _canvas.Document.FileName = filePath

                ' Garantisci che i layer predefiniti esistano anche nel documento caricato
                EnsureDefaultLayersInDocument()

                ' Zoom fit e sincronizza le combo unità/scala dell'app
                ' con quelle del file caricato.
                _canvas.ZoomFit()
                SyncUnitsScaleCombos()

                UpdateTitle()
                ' The status message takes the file name without its folder and the number of
                ' entities now in the document.
                _lblPrompt.Text = Localization.Loc.T("MainForm_Status_Opened", Path.GetFileName(filePath), _canvas.Document.Entities.Count)

                ' Settings are optional; when present, the opened path is added to the recent
                ' files list.
                If _settings IsNot Nothing Then _settings.AddRecentFile(filePath)
            End If

        Catch ex As Exception
            MessageBox.Show(Localization.Loc.T("MainForm_Msg_OpenError", ex.Message), Localization.Loc.T("MainForm_Dialog_OpenTitle"),
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Cursor = Cursors.Default
        End Try

    End Sub

    ' ==================== File: Salva / Salva con nome ====================

    ''' <summary>
    ''' Verifica se siamo in modalità dimostrazione e blocca il salvataggio.
    ''' Restituisce True se il salvataggio deve essere bloccato.
    ''' </summary>
    Private Function BlockSaveInDemoMode() As Boolean
        ' Outside demo mode the function returns False at once and shows nothing, so the caller
        ' goes on with the save.
        If Not LicenseGate.IsDemoMode Then Return False

        MessageBox.Show(
            Localization.Loc.T("MainForm_Msg_SaveDisabledInDemo"),
            Localization.Loc.T("MainForm_Title_DemoMode"),
            MessageBoxButtons.OK,
            MessageBoxIcon.Information)
        ' True tells each save handler to return before any dialog opens or any file is written.
        Return True
    End Function

    Private Sub OnSave(sender As Object, e As EventArgs)

        If BlockSaveInDemoMode() Then Return

        ' Se il documento ha un file associato E la cartella esiste, salva direttamente
        Dim docFolder As String = If(String.IsNullOrEmpty(_canvas.Document.FileName), "",
                                     Path.GetDirectoryName(_canvas.Document.FileName))
        ' Saving directly needs both a stored file name and an existing folder. Example: a
        ' document loaded from a folder that has since been deleted still has a FileName, but
        ' Directory.Exists fails, so the code falls through to the dialog instead of writing into
        ' a missing folder. For a new document docFolder is empty and the first test already
        ' fails.
        If Not String.IsNullOrEmpty(_canvas.Document.FileName) AndAlso Directory.Exists(docFolder) Then
            SaveToFile(_canvas.Document.FileName)
            Return
        End If

        ' Cartella non esiste più o documento nuovo: apri dialog
        Using dlg As New SaveFileDialog()
            dlg.Filter = Localization.Loc.T("MainForm_Dialog_DwgDxfSaveFilter")
            dlg.Title = Localization.Loc.T("MainForm_Dialog_SaveDwgTitle")
            dlg.DefaultExt = "dwg"
            ' A new drawing gets the localized default name with a .dwg extension, so the
            ' preselected save format is DWG.
            dlg.FileName = Localization.Loc.T("MainForm_Dialog_DefaultDrawingName") & ".dwg"

            ' The last save folder is used only if settings exist, the folder is set and it still
            ' exists; otherwise an empty string leaves the starting folder to the dialog.
            dlg.InitialDirectory = If(_settings IsNot Nothing AndAlso
                                                         Not String.IsNullOrEmpty(_settings.LastSaveFolder) AndAlso
                                                         Directory.Exists(_settings.LastSaveFolder),
                                                         _settings.LastSaveFolder, "")

            ' The writer that SaveToFile uses depends on the extension of the chosen name, not on
            ' the filter index.
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                SaveToFile(dlg.FileName)
            End If
        End Using
    End Sub

    Private Sub OnSaveAs(sender As Object, e As EventArgs)

        If BlockSaveInDemoMode() Then Return

        ' Salva con nome = default DWG. Il DXF ha pulsante dedicato (OnSaveDxf).
        Using dlg As New SaveFileDialog()
            dlg.Filter = Localization.Loc.T("MainForm_Dialog_DwgDxfSaveFilter")
            ' The dialog always opens here, even when the document already has a file name, and a
            ' confirmed path becomes the document's new file name through SaveToFile.
            dlg.Title = Localization.Loc.T("MainForm_Dialog_SaveAsTitle")
            dlg.DefaultExt = "dwg"

            ' FileName: nome file corrente, altrimenti default
            dlg.FileName = If(String.IsNullOrEmpty(_canvas.Document.FileName),
                              Localization.Loc.T("MainForm_Dialog_DefaultDrawingName") & ".dwg",
                              Path.GetFileName(_canvas.Document.FileName))

            ' Cartella iniziale: quella del file corrente se presente, altrimenti l'ultima salvata dall'utente.
            dlg.InitialDirectory = If(Not String.IsNullOrEmpty(_canvas.Document.FileName),
                                      Path.GetDirectoryName(_canvas.Document.FileName),
                                      If(_settings IsNot Nothing AndAlso
                                         Not String.IsNullOrEmpty(_settings.LastSaveFolder) AndAlso
                                         Directory.Exists(_settings.LastSaveFolder),
                                         _settings.LastSaveFolder, ""))

            If dlg.ShowDialog(Me) = DialogResult.OK Then
                SaveToFile(dlg.FileName)
            End If
        End Using

    End Sub

    ''' <summary>
    ''' Salvataggio esplicito in DXF: apre sempre un SaveFileDialog con filtro
    ''' .dxf e default del nome del file corrente (o il nome predefinito se nuovo).
    ''' DXF resta gestito dal writer manuale (DxfWriter).
    ''' </summary>
    Private Sub OnSaveDxf(sender As Object, e As EventArgs)

        If BlockSaveInDemoMode() Then Return

        ' The base name drops the current extension. A document stored as a .dwg therefore gets
        ' the same name with .dxf proposed.
        Dim nome As String = If(String.IsNullOrEmpty(_canvas.Document.FileName),
                                Localization.Loc.T("MainForm_Dialog_DefaultDrawingName"),
                                Path.GetFileNameWithoutExtension(_canvas.Document.FileName))

        Using dlg As New SaveFileDialog()
            dlg.Filter = Localization.Loc.T("MainForm_Dialog_DxfFilter")
            dlg.Title = Localization.Loc.T("MainForm_Dialog_SaveDxfTitle")
            dlg.DefaultExt = "dxf"
            ' AddExtension together with DefaultExt appends .dxf when the user types a name
            ' without an extension.
            dlg.AddExtension = True
            dlg.FileName = nome & ".dxf"
            dlg.InitialDirectory = If(_settings IsNot Nothing AndAlso
                                      Not String.IsNullOrEmpty(_settings.LastSaveFolder) AndAlso
                                      Directory.Exists(_settings.LastSaveFolder),
                                      _settings.LastSaveFolder, "")

            ' Returning here is inside Using, so the dialog is still disposed.
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return

            Try
                Cursor = Cursors.WaitCursor
                Dim writer As New DxfWriter()
                ' Nothing in this method assigns Document.FileName or IsModified. In settings only
                ' LastSaveFolder is recorded, not the recent files list as SaveToFile does.
                writer.WriteFile(dlg.FileName, _canvas.Document)

                If _settings IsNot Nothing Then
                    _settings.LastSaveFolder = Path.GetDirectoryName(dlg.FileName)
                End If
                _lblPrompt.Text = Localization.Loc.T("MainForm_Status_SavedDxf", Path.GetFileName(dlg.FileName))
            Catch ex As Exception
                MessageBox.Show(Localization.Loc.T("MainForm_Msg_SaveDxfError", ex.Message), Localization.Loc.T("MainForm_Dialog_SaveDxfTitle"),
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                Cursor = Cursors.Default
            End Try
        End Using

    End Sub

    ' ==================== File: Esporta ====================

    Private Sub OnExport(sender As Object, e As EventArgs)

        ' Determina gli entity da esportare: selezionati oppure tutti
        Dim selected = _canvas.SelectedEntities
        ' A non-empty selection limits the export to it; a Nothing or empty selection exports
        ' every entity in the document. Example: with three entities selected out of fifty, only
        ' those three are passed on and the dialog title receives the count 3.
        Dim entities As IEnumerable(Of EntityBase) = If(selected IsNot Nothing AndAlso selected.Count > 0,
                          selected,
                          _canvas.Document.Entities)

        Dim defaultName = If(String.IsNullOrEmpty(_canvas.Document.FileName),
                             Localization.Loc.T("MainForm_Dialog_DefaultExportName"),
                             Path.GetFileNameWithoutExtension(_canvas.Document.FileName))

        Using dlg As New SaveFileDialog()
            dlg.Title = If(selected IsNot Nothing AndAlso selected.Count > 0,
                           Localization.Loc.T("MainForm_Dialog_ExportSelectedTitle", selected.Count),
                           Localization.Loc.T("MainForm_Dialog_ExportAllTitle"))
            dlg.Filter = Localization.Loc.T("MainForm_Dialog_ExportFilter")
            ' FilterIndex is 1-based, so the first entry of the localized filter is preselected.
            dlg.FilterIndex = 1
            dlg.DefaultExt = "dwg"
            dlg.FileName = defaultName

            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return

            Try
                Cursor = Cursors.WaitCursor
                Dim exportPath = dlg.FileName
                ' The extension is lowercased so that Select Case also matches names such as .PNG
                ' or .Dwg.
                Dim ext = IO.Path.GetExtension(exportPath).ToLowerInvariant()

                Select Case ext
                    Case ".dwg"
                        ' Only the DWG exporter reports success. On False the status line is left
                        ' unchanged, while the PDF and image branches set it whenever no exception
                        ' occurs.
                        If DrawingExporter.ExportDwg(entities, _canvas.Document, exportPath, Me) Then
                            _lblPrompt.Text = Localization.Loc.T("MainForm_Status_Exported", IO.Path.GetFileName(exportPath))
                        End If
                    Case ".pdf"
                        DrawingExporter.ExportPdf(entities, exportPath)
                        _lblPrompt.Text = Localization.Loc.T("MainForm_Status_Exported", IO.Path.GetFileName(exportPath))
                    ' Every raster extension listed goes through the same call, with the same dark
                    ' background colour that the area image export also uses.
                    Case ".png", ".jpg", ".jpeg", ".tif", ".tiff", ".bmp"
                        ' backgroundColor = sfondo scuro
                        DrawingExporter.ExportImage(entities, exportPath, Color.FromArgb(30, 30, 40))
                        _lblPrompt.Text = Localization.Loc.T("MainForm_Status_Exported", IO.Path.GetFileName(exportPath))
                    Case Else
                        ' A name with any other extension, for example one typed by hand, ends
                        ' here with a warning, and this method writes no file.
                        MessageBox.Show(Localization.Loc.T("MainForm_Msg_UnsupportedFormat"),
                                        Localization.Loc.T("MainForm_Dialog_ExportTitle"),
                                        MessageBoxButtons.OK,
                                        MessageBoxIcon.Warning)
                End Select
            Catch ex As Exception
                MessageBox.Show(Localization.Loc.T("MainForm_Msg_ExportError", ex.Message),
                                Localization.Loc.T("MainForm_Dialog_ExportTitle"),
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Error)
            Finally
                Cursor = Cursors.Default
            End Try
        End Using

    End Sub

    ' ==================== File: Esporta Area immagine ====================

    Private Sub OnExportAreaImage(sender As Object, e As EventArgs)

        ' --- Step 1: dialog risoluzione. ---
        Dim targetPx As Integer
        ' The dialog receives 4000 as its constructor argument. The chosen long-side pixel count
        ' is copied out before the dialog is disposed, because the export callback runs later.
        Using resDlg As New ExportResolutionDialog(4000)
            If resDlg.ShowDialog(Me) <> DialogResult.OK Then Return
            targetPx = resDlg.TargetLongSidePx
        End Using

        ' --- Step 2: avvia il comando di picking area. Alla conferma,
        '     la callback AreaPicked (qui sotto) apre il SaveFileDialog
        '     ed esegue il salvataggio con DrawingExporter.ExportImageRegion. ---
        Dim cmd As New PickImageExportAreaCommand(_canvas)
        ' The handler runs only when the command raises AreaPicked, after this method has already
        ' returned. It captures targetPx and receives the picked rectangle in world coordinates as
        ' worldRect.
        AddHandler cmd.AreaPicked, Sub(s, worldRect)

                                       ' --- Step 3: dialog formato file ---
                                       Using saveDlg As New SaveFileDialog()
                                           saveDlg.Title = Localization.Loc.T("MainForm_Dialog_ExportImageTitle")
                                           saveDlg.Filter = Localization.Loc.T("MainForm_Dialog_ImageFilter")
                                           saveDlg.FilterIndex = 1
                                           saveDlg.DefaultExt = "png"
                                           saveDlg.FileName = Localization.Loc.T("MainForm_Dialog_DefaultExportName")

                                           ' Return here leaves only the handler, so cancelling
                                           ' the file dialog drops the picked area without
                                           ' exporting.
                                           If saveDlg.ShowDialog(Me) <> DialogResult.OK Then Return

                                           Try
                                               Me.Cursor = Cursors.WaitCursor
                                               Dim imagePath As String = saveDlg.FileName

                                               ' Document and Viewport3D are read when the handler
                                               ' runs, after the area is confirmed, not when the
                                               ' command was created.
                                               DrawingExporter.ExportImageRegion(
                                               _canvas.Document,
                                               _canvas.Viewport3D,
                                               worldRect,
                                               imagePath,
                                               Color.FromArgb(30, 30, 40),
                                               targetPx)

                                               _lblPrompt.Text = Localization.Loc.T("MainForm_Status_Exported", IO.Path.GetFileName(imagePath))

                                           Catch ex As Exception
                                               MessageBox.Show(
                                                   Localization.Loc.T("MainForm_Msg_ExportError", ex.Message),
                                                   Localization.Loc.T("MainForm_Dialog_ExportTitle"),
                                                   MessageBoxButtons.OK,
                                                   MessageBoxIcon.Error)
                                           Finally
                                               Me.Cursor = Cursors.Default
                                           End Try
                                       End Using
                                   End Sub
        ' The handler is attached before the canvas activates the command, so it is in place for
        ' the first pick.
        StartCommand(cmd)

    End Sub

    ' ==================== File: Salvataggio interno ====================
    Private Sub SaveToFile(filePath As String)

        ' Errors from either writer are shown as a message. The document's file name and modified
        ' flag change only after the write returns normally.
        Try
            Cursor = Cursors.WaitCursor

            ' Per DWG usa l'esportatore DWG
            If IO.Path.GetExtension(filePath).Equals(".dwg", StringComparison.OrdinalIgnoreCase) Then
                If Not DrawingExporter.ExportDwg(_canvas.Document.Entities, _canvas.Document, filePath, Me) Then
                    ' Returning inside Try still runs Finally, so the cursor is reset. FileName,
                    ' IsModified, settings and the title keep their previous values, and OnOpen
                    ' relies on IsModified staying True in this case.
                    Return
                End If
            Else
                ' Per DXF/altri formati usa il writer manuale
                Dim writer As New DxfWriter()
                writer.WriteFile(filePath, _canvas.Document)
            End If

            _canvas.Document.FileName = filePath
            ' Clearing the flag only after a successful write is what marks the document as saved
            ' for OnOpen's check and for UpdateTitle.
            _canvas.Document.IsModified = False

            If _settings IsNot Nothing Then
                ' Both the folder and the recent list are updated. The next save dialog that reads
                ' LastSaveFolder then starts in this folder.
                _settings.LastSaveFolder = Path.GetDirectoryName(filePath)
                _settings.AddRecentFile(filePath)
            End If

            UpdateTitle()
            _lblPrompt.Text = Localization.Loc.T("MainForm_Status_Saved", Path.GetFileName(filePath))

        Catch ex As Exception
            MessageBox.Show(Localization.Loc.T("MainForm_Msg_SaveError", ex.Message), Localization.Loc.T("Common_Error"),
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Cursor = Cursors.Default
        End Try

    End Sub

    Private Sub OnExit(sender As Object, e As EventArgs)
        ' Close goes through the form's normal closing events rather than ending the process
        ' directly.
        Close()
    End Sub

    ' ==================== Modifica: Copia (multi-selezione) ====================

    Private Sub OnCopy(sender As Object, e As EventArgs)

        Dim selection = _canvas.SelectedEntities
        ' An empty selection is reported on the status line, and the clipboard is not touched.
        If selection.Count = 0 Then
            _lblPrompt.Text = Localization.Loc.T("MainForm_Status_NothingSelectedToCopy")
            Return
        End If

        Try
            Dim exporter = New AutoCADClipboardImporter()
            ' The copy returns a Boolean: False gives a status-line note, while an exception gives
            ' a message box.
            Dim ok = exporter.CopyToClipboard(selection, _canvas.Document)
            If ok Then
                _lblPrompt.Text = Localization.Loc.T("MainForm_Status_CopiedToClipboard", selection.Count)
            Else
                _lblPrompt.Text = Localization.Loc.T("MainForm_Status_CopyClipboardError")
            End If
        Catch ex As Exception
            MessageBox.Show(Localization.Loc.T("MainForm_Msg_CopyError", ex.Message), Localization.Loc.T("MainForm_Dialog_CopyTitle"),
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    ' ==================== Modifica: Incolla ====================

    Private Sub OnPaste(sender As Object, e As EventArgs)

        Try
            Cursor = Cursors.WaitCursor

            Dim exporter = New AutoCADClipboardImporter()
            ' PasteFromClipboard returns the number of entities it added to the document and
            ' leaves a text in LastMessage in either case.
            Dim entitiesAdded = exporter.PasteFromClipboard(_canvas.Document)

            If entitiesAdded > 0 Then
                ' Zooming to fit after a paste brings the new entities into view, along with
                ' everything else in the document.
                _canvas.ZoomFit()
                UpdateTitle()
                _lblPrompt.Text = exporter.LastMessage
            Else
                _lblPrompt.Text = exporter.LastMessage
                ' When nothing was added, the importer's message is also shown in a box, with a
                ' localized hint appended after a blank line.
                MessageBox.Show(
                    exporter.LastMessage & Environment.NewLine & Environment.NewLine &
                    Localization.Loc.T("MainForm_Msg_PasteHint"),
                    Localization.Loc.T("MainForm_Dialog_PasteTitle"),
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information)
            End If

        Catch ex As Exception
            MessageBox.Show(Localization.Loc.T("MainForm_Msg_PasteError", ex.Message), Localization.Loc.T("MainForm_Dialog_PasteErrorTitle"),
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
        Finally
            Cursor = Cursors.Default
        End Try

    End Sub

    ' ==================== Modifica: Annulla / Ripeti ====================

    Private Sub OnUndo(sender As Object, e As EventArgs)
        ' Undo and Redo on the canvas return False when there is nothing to apply. The title is
        ' refreshed only when a step was actually applied.
        If _canvas.Undo() Then
            UpdateTitle()
            _lblPrompt.Text = Localization.Loc.T("MainForm_Status_Undone")
        Else
            _lblPrompt.Text = Localization.Loc.T("MainForm_Status_NothingToUndo")
        End If
    End Sub

    Private Sub OnRedo(sender As Object, e As EventArgs)
        If _canvas.Redo() Then
            UpdateTitle()
            _lblPrompt.Text = Localization.Loc.T("MainForm_Status_Redone")
        Else
            _lblPrompt.Text = Localization.Loc.T("MainForm_Status_NothingToRedo")
        End If
    End Sub

    ' ==================== Modifica: Cancella ====================

    Private Sub OnErase(sender As Object, e As EventArgs)

        Dim selection = _canvas.SelectedEntities
        If selection.Count = 0 Then
            _lblPrompt.Text = Localization.Loc.T("MainForm_Status_NothingSelected")
            Return
        End If

        ' Erasing is started as a command on the canvas rather than done here, and the live
        ' selection list is passed to it.
        StartCommand(New EraseCommand(_canvas, selection))

    End Sub

    ' ==================== Modifica: Seleziona tutto ====================

    Private Sub OnSelectAll(sender As Object, e As EventArgs)
        ' Both the IsSelected flag on each entity and the canvas's SelectedEntities list are set,
        ' because the handlers in this class read one or the other: OnAssignMaterial scans the
        ' flags, while copy, erase and export use the list.
        For Each ent In _canvas.Document.Entities
            ent.IsSelected = True
        Next
        ' Clearing before AddRange keeps each entity in the list once, even if some were already
        ' selected.
        _canvas.SelectedEntities.Clear()
        _canvas.SelectedEntities.AddRange(_canvas.Document.Entities)
        _canvas.Invalidate()
        ' The selection count label is set here from the list just filled.
        _lblSelection.Text = Localization.Loc.T("MainForm_Status_Selection", _canvas.SelectedEntities.Count)
    End Sub

    ' ==================== Modifica: Gestione livelli ====================

    Private Sub OnManageLayers(sender As Object, e As EventArgs)
        Using dlg As New LayerManagerDialog(_canvas.Document)
            dlg.ShowDialog(Me)
        End Using
        ' The scene is redrawn after the dialog closes whatever its result, because layer changes
        ' may have been applied to the document.
        _canvas.InvalidateScene()
    End Sub

    ' ==================== Visualizza: Zoom ====================

    Private Sub OnZoomFit(sender As Object, e As EventArgs)
        _canvas.ZoomFit()
    End Sub

    Private Sub OnZoomIn(sender As Object, e As EventArgs)
        _canvas.ZoomIn()
    End Sub

    Private Sub OnZoomOut(sender As Object, e As EventArgs)
        _canvas.ZoomOut()
    End Sub

    ' ==================== Visualizza: Modalità 3D ====================

    Private Sub OnSet3DMode(mode As View3DMode)
        _canvas.Viewport3D.SetMode(mode)
        _canvas.InvalidateScene()
        ' The status text shows the enum name of the mode, not a localized label.
        _lblPrompt.Text = Localization.Loc.T("MainForm_Status_View3DMode", mode.ToString())
    End Sub

    ' ==================== Visualizza: Modalità Renderer ====================

    Private Sub OnSetRenderMode(mode As RenderMode3D)
        ' Any renderer other than Wireframe needs a 3D view, so if none is active the viewport is
        ' switched to Isometric. Example: choosing HiddenLine in a plain 2D view sets RenderMode,
        ' then calls SetMode(Isometric), and a single redraw follows.
        _canvas.Viewport3D.RenderMode = mode
        ' Se siamo in modalità 2D e selezioniamo un renderer 3D, passa automaticamente a Isometric
        If mode <> RenderMode3D.Wireframe Then
            If Not _canvas.Viewport3D.Is3DViewActive Then
                _canvas.Viewport3D.SetMode(View3DMode.Isometric)
            End If
        End If
        _canvas.InvalidateScene()
        ' HiddenLine and Wireframe get their own labels, and every other value is shown with the
        ' rendered label.
        Dim modeStr = If(mode = RenderMode3D.HiddenLine, Localization.Loc.T("MainForm_Status_RenderHiddenLine"),
                        If(mode = RenderMode3D.Wireframe, Localization.Loc.T("MainForm_Status_RenderWireframe"), Localization.Loc.T("MainForm_Status_RenderRendered")))
        _lblPrompt.Text = Localization.Loc.T("MainForm_Status_RenderModeLabel", modeStr)
    End Sub
    ' ==================== Modifica: Assegna Materiale ====================

    Private Sub OnAssignMaterial(sender As Object, e As EventArgs)

        ' Raccogli entity selezionati
        Dim selected = New List(Of EntityBase)
        ' The selection is read from each entity's IsSelected flag rather than from
        ' SelectedEntities.
        For Each ent In _canvas.Document.Entities
            If ent.IsSelected Then selected.Add(ent)
        Next

        If selected.Count = 0 Then
            _lblPrompt.Text = Localization.Loc.T("MainForm_Status_SelectEntitiesFirst")
            Return
        End If

        ' Usa il materiale corrente del primo oggetto come default
        Using dlg As New MaterialPickerDialog(selected(0).MaterialColor, selected(0).MaterialSpecular, selected(0).MaterialShininess)
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                ' All three properties are applied to every selected entity and overwrite their
                ' differing values. The document is then marked modified, so the unsaved-changes
                ' prompt in OnOpen applies.
                For Each ent In selected
                    ent.MaterialColor = dlg.SelectedColor
                    ent.MaterialSpecular = dlg.SelectedSpecular
                    ent.MaterialShininess = dlg.SelectedShininess
                Next
                _canvas.Document.IsModified = True
                _canvas.InvalidateScene()
                _lblPrompt.Text = Localization.Loc.T("MainForm_Status_MaterialAssigned", selected.Count)
            End If
        End Using

    End Sub

    ' ==================== Strumenti: Impostazioni App ====================

    Private Sub OnAppSettings(sender As Object, e As EventArgs)
        Using dlg As New ApplicationSettingsDialog()
            dlg.ShowDialog(Me)
        End Using
        ' The button state is refreshed whenever the dialog closes, whether or not any setting was
        ' changed.
        UpdateAIButtonsState(False)
    End Sub

    ' ==================== Strumenti: Toggle griglia/snap ====================

    Private Sub OnToggleGrid(sender As Object, e As EventArgs)
        _canvas.Grid.GridVisible = Not _canvas.Grid.GridVisible
        ' The button's checked state is read back from the grid after the toggle, so the two stay
        ' in step.
        _btnGridToggle.Checked = _canvas.Grid.GridVisible
        _canvas.InvalidateScene()
    End Sub

    Private Sub OnToggleSnap(sender As Object, e As EventArgs)
        _canvas.Grid.SnapEnabled = Not _canvas.Grid.SnapEnabled
        _btnSnapToggle.Checked = _canvas.Grid.SnapEnabled

        ' The snap label shows the new state in text and colour: lime green when on, gray when
        ' off.
        _lblSnap.Text = If(_canvas.Grid.SnapEnabled, Localization.Loc.T("MainForm_Status_SnapOn"), Localization.Loc.T("MainForm_Status_SnapOff"))
        _lblSnap.ForeColor = If(_canvas.Grid.SnapEnabled, Color.LimeGreen, Color.Gray)
    End Sub

    ' ==================== Toggle OSNAP ====================

    Private Sub OnToggleOsnap(sender As Object, e As EventArgs)
        _canvas.Osnap.OsnapEnabled = Not _canvas.Osnap.OsnapEnabled
        _lblPrompt.Text = If(_canvas.Osnap.OsnapEnabled, Localization.Loc.T("MainForm_Status_OsnapOn"), Localization.Loc.T("MainForm_Status_OsnapOff"))
        ' Only Invalidate is called here, while the grid toggle calls InvalidateScene.
        _canvas.Invalidate()
    End Sub

    ' ==================== Helper: conserva altezza muro tra comandi ====================

    ''' <summary>
    ''' Crea un DrawWallCommand che ricorda l'ultima altezza inserita
    ''' salvandola in _settings.WallDefaultHeight.
    ''' </summary>
    Private Function MakeWallCommand() As DrawWallCommand
        ' The starting height comes from settings, or 2700.0 when there are none. The callback
        ' writes each height the command reports back into settings, so the next wall command
        ' starts from it. Without settings the callback does nothing, and every new command starts
        ' at 2700.0 again.
        Return New DrawWallCommand(_canvas,
            If(_settings IsNot Nothing, _settings.WallDefaultHeight, 2700.0R),
            Sub(h) If _settings IsNot Nothing Then _settings.WallDefaultHeight = h)
    End Function

    Private Sub StartCommand(cmd As CommandBase)
        _canvas.ActivateCommand(cmd)
    End Sub

    ''' <summary>
    ''' Attiva un comando "ripetitivo" tramite una factory di istanze.
    ''' </summary>
    Private Sub StartRepeatable(factory As Func(Of CommandBase))
        ' The canvas receives the factory itself rather than one command instance, unlike
        ' StartCommand.
        _canvas.ActivateCommand(factory)
    End Sub

    ' ==================== Modifica ====================

    Private Sub OnActivateSelect(sender As Object, e As EventArgs)
        ' This calls ActivateCommand directly, which has the same effect as going through
        ' StartCommand.
        _canvas.ActivateCommand(New SelectCommand(_canvas))
    End Sub
    Private Sub OnMoveSelected(sender As Object, e As EventArgs)
        ' Each of these editing commands receives only the canvas. No selection check is made
        ' here, unlike OnErase and OnExplodeBlock.
        StartCommand(New MoveCommand(_canvas))
    End Sub

    Private Sub OnCopySelected(sender As Object, e As EventArgs)
        StartCommand(New CopyCommand(_canvas))
    End Sub

    Private Sub OnRotateSelected(sender As Object, e As EventArgs)
        StartCommand(New RotateCommand(_canvas))
    End Sub

    Private Sub OnScaleSelected(sender As Object, e As EventArgs)
        StartCommand(New ScaleCommand(_canvas))
    End Sub

    Private Sub OnStretchSelected(sender As Object, e As EventArgs)
        StartCommand(New StretchCommand(_canvas))
    End Sub

    Private Sub OnMirrorSelected(sender As Object, e As EventArgs)
        StartCommand(New MirrorCommand(_canvas))
    End Sub

    Private Sub OnOffsetSelected(sender As Object, e As EventArgs)
        StartCommand(New OffsetCommand(_canvas))
    End Sub

    ' ==================== Blocchi ====================

    Private Sub OnCreateBlock(sender As Object, e As EventArgs)
        ' The current SelectedEntities list is passed into the command when it is created.
        StartCommand(New CreateBlockCommand(_canvas, _canvas.SelectedEntities))
    End Sub

    Private Sub OnInsertBlock(sender As Object, e As EventArgs)
        StartCommand(New InsertBlockCommand(_canvas))
    End Sub

    Private Sub OnImportDwgAsBlock(sender As Object, e As EventArgs)
        StartCommand(New InsertDwgAsBlockCommand(_canvas))
    End Sub

    ' ==================== Strumenti: Misura ====================

    Private Sub OnMeasure(sender As Object, e As EventArgs)
        StartCommand(New MeasureCommand(_canvas))
    End Sub

    ' ==================== Strumenti: Stampa Offerta ====================

    Private Sub OnPrintOfferta(sender As Object, e As EventArgs)

        ' Mostra il dialog di scelta della sorgente dati
        Using choiceDlg As New OffertaSourceChoiceDialog()
            If choiceDlg.ShowDialog(Me) <> DialogResult.OK Then Return

            ' Any choice other than Database prints from the current drawing.
            If choiceDlg.Choice = OffertaSourceChoiceDialog.SourceChoice.Database Then
                OffertaReportPrinter.PrintFromDatabase(Me, _canvas)
            Else
                OffertaReportPrinter.PrintFromDrawing(Me, _canvas)
            End If
        End Using

    End Sub

    ' ==================== Strumenti: Report Designer ====================

    Private Sub OnReportDesigner(sender As Object, e As EventArgs)
        ReportDesigner.ShowDesigner(Me)
    End Sub

    ' ==================== Strumenti: Offerta ====================

    Private Sub OnEditOfferta(sender As Object, e As EventArgs)
        Using dlg As New OfferteManagerForm()
            dlg.ShowDialog(Me)
        End Using
    End Sub

    ' ==================== Modifica: Explode Block ====================

    Private Sub OnExplodeBlock(sender As Object, e As EventArgs)

        Dim selection = _canvas.SelectedEntities
        ' This uses the same guard as OnErase: with no selection only the status line changes and
        ' no command starts.
        If selection.Count = 0 Then
            _lblPrompt.Text = Localization.Loc.T("MainForm_Status_NothingSelected")
            Return
        End If

        StartCommand(New ExplodeCommand(_canvas, selection))

    End Sub

    ' ==================== Inserisci: Blocco Catalogo ====================

    Private Sub OnInsertCatalogBlock(sender As Object, e As EventArgs)
        StartCommand(New InsertCatalogBlockCommand(_canvas))
    End Sub

End Class
End Namespace
