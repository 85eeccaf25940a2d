' Connects the main window's menu and keyboard actions to drawing commands, and loads and saves
' user preferences and the window placement. Most handlers build a command bound to the shared
' canvas and pass it to StartCommand, or pass StartRepeatable a factory so a new command can be
' built each time it starts. Area-based actions first run a pick command and do their real work
' later, inside its AreaPicked handler. Printing copies options out of a setup dialog, then prints
' the whole drawing, a title block reference or a picked rectangle. LoadUserSettings pushes saved
' osnap, snap, grid spacing and hover colour into the canvas, and SaveUserSettings reads them back
' together with the window placement when the form closes.
Imports MiniCAD.Commands
Imports MiniCAD.Drawing
Imports MiniCAD.Drawing.Core
Imports MiniCAD.Drawing.Geometry
Imports MiniCAD.Entities
Imports MiniCAD.Localization

Namespace MiniCAD.Forms
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    ' ─── NUOVO: Grid Spacing ─────────────────────────────────────────────────
    ' ─────────────────────────────────────────────────────────────────────────

    ' ─── Blocchi ──────────────────────────────────────────────────────────────
    Private Sub OnInsertCartiglio(sender As Object, e As EventArgs)
        ' Each block handler below creates a fresh command bound to the shared canvas and passes
        ' that instance to StartCommand.
        StartCommand(New InsertCartiglioCommand(_canvas))
    End Sub

    Private Sub OnInsertSimboloEsecutivo(sender As Object, e As EventArgs)
        StartCommand(New InsertSimboloEsecutivoCommand(_canvas))
    End Sub

    Private Sub OnInsertNewArticolo(sender As Object, e As EventArgs)
        StartCommand(New InsertNewArticoloCommand(_canvas))
    End Sub

    ''' <summary>
    ''' This one goes through StartRepeatable with a factory instead of an instance, so a new
    ''' DrawLocaleCommand can be built each time it is started.
    ''' </summary>
    Private Sub OnDrawLocale(sender As Object, e As EventArgs)
        StartRepeatable(Function() New DrawLocaleCommand(_canvas))
    End Sub

    Private Sub OnPopulate3DBlocks(sender As Object, e As EventArgs)
        StartCommand(New Populate3DBlocksCommand(_canvas))
    End Sub

    Private Sub OnNumberBlock(sender As Object, e As EventArgs)
        StartCommand(New NumberBlockCommand(_canvas))
    End Sub
    Private Sub OnAssignArticleAttributes(sender As Object, e As EventArgs)
        StartCommand(New AssignArticleAttributesCommand(_canvas))
    End Sub

    Private Sub OnMoveSubBlock(sender As Object, e As EventArgs)
        StartCommand(New MoveSubBlockCommand(_canvas))
    End Sub

    Private Sub OnGenerateTabella(sender As Object, e As EventArgs)
        StartCommand(New GenerateTabellaCommand(_canvas))
    End Sub

    Private Sub OnSyncOfferta(sender As Object, e As EventArgs)
        StartCommand(New SyncOffertaCommand(_canvas))
    End Sub

    Private Sub OnCreaOfferta(sender As Object, e As EventArgs)
        StartCommand(New CreaOffertaCommand(_canvas))
    End Sub

    ' ─── Rendering AI ─────────────────────────────────────────────────────────

    Private Sub OnAIRendering(sender As Object, e As EventArgs)
        ' The dialog is built with both arguments Nothing and is disposed by the Using block once
        ' it closes.
        Using form As New AIRenderingForm(Nothing, Nothing)
            form.ShowDialog(Me)
        End Using
    End Sub

    ' ─── Vista Prospettica (scegliere area) ──────────────────────────────────

    Private Sub OnPerspectiveView(sender As Object, e As EventArgs)
        ' The pick command only collects a rectangle, and the perspective view runs later inside
        ' the AreaPicked handler. The handler is attached before StartCommand so it is in place
        ' when an area is picked.
        Dim cmd As New PickImageExportAreaCommand(_canvas)
        AddHandler cmd.AreaPicked, Sub(s As Object, rect As RectangleF)
                                       PerspectiveViewCommand.Run(_canvas, rect, Me)
                                   End Sub
        StartCommand(cmd)
    End Sub

    ' ─── AIPhotoReal (scegliere area con prospettica) ────────────────────────

    Private Sub OnAIPhotoReal(sender As Object, e As EventArgs)
        Dim cmd As New PickImageExportAreaCommand(_canvas)
        AddHandler cmd.AreaPicked, Sub(s As Object, rect As RectangleF)
                                       Try
                                           ' The wait cursor covers only the Run call. Finally
                                           ' restores the default cursor even when Run throws, and
                                           ' the Catch turns any exception into a localized error
                                           ' box so it does not escape the event handler.
                                           Me.Cursor = Cursors.WaitCursor
                                           AIPhotoRealCommand.Run(_canvas, rect, Me)
                                       Catch ex As Exception
                                           MessageBox.Show(Loc.T("MainForm_Msg_AIRenderingAreaError", ex.Message), Loc.T("MainForm_Dialog_AIRenderingAreaTitle"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                                       Finally
                                           Me.Cursor = Cursors.Default
                                       End Try
                                   End Sub
        StartCommand(cmd)
    End Sub

    ' ─── Stampa WYSIWYG ─────────────────────────────────────────────────────

    Private Sub OnStampa(sender As Object, e As EventArgs)
        ' Options are copied into locals because the dialog is disposed when the Using block ends,
        ' which happens before printing; the doPrint callback captures these locals.
        Dim origine As PrintSetupForm.PrintOrigin
        Dim fitToPage As Boolean
        Dim scalaRatio As Double
        Dim targetRect As RectangleF? = Nothing
        Dim printerName As String = ""
        Dim paperWidthMm As Double = 0
        Dim paperHeightMm As Double = 0
        Dim landscape As Boolean = False

        Using dlg As New PrintSetupForm(_canvas.Document)
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            origine = dlg.Origine
            fitToPage = dlg.FitToPage
            scalaRatio = dlg.ScalaRatio
            printerName = dlg.PrinterName
            paperWidthMm = dlg.PaperWidthMm
            paperHeightMm = dlg.PaperHeightMm
            landscape = dlg.Landscape
            ' The title block's bounding box is read while the dialog is still alive. It stays
            ' Nothing when no reference was chosen, and the Cartiglio case then shows a warning.
            If dlg.CartiglioRef IsNot Nothing Then
                targetRect = dlg.CartiglioRef.GetBoundingBox()
            End If
        End Using

        ' An empty printer name stops the print before any area is worked out.
        If String.IsNullOrEmpty(printerName) Then
            MessageBox.Show(Loc.T("MainForm_Msg_NoPrinter"), Loc.T("MainForm_Dialog_PrintTitle"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' The ratio from the dialog is converted once here, and the result is shared by every
        ' print path through the callback.
        Dim scala As Double = PrintRenderer.ScaleFromRatio(scalaRatio)

        ' callback comune per stampare l'area calcolata
        Dim doPrint As Action(Of RectangleF) =
            Sub(area As RectangleF)
                ' All three origins share this one callback, so they differ only in the rectangle
                ' passed in; the canvas's 3D viewport is forwarded as well.
                PrintRenderer.ExecutePrint(_canvas.Document, area, printerName, paperWidthMm, paperHeightMm,
                                           landscape, scala, fitToPage, viewport3D:=_canvas.Viewport3D)
            End Sub

        Select Case origine
            Case PrintSetupForm.PrintOrigin.TuttoDisegno
                ' GetBoundingBox returns a nullable value; a drawing with no value gets an
                ' information message instead of a print.
                Dim bb = _canvas.Document.GetBoundingBox()
                If Not bb.HasValue Then
                    MessageBox.Show(Loc.T("MainForm_Msg_NoEntitiesToPrint"), Loc.T("MainForm_Dialog_PrintTitle"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    doPrint(bb.Value)
                End If

            Case PrintSetupForm.PrintOrigin.Cartiglio
                If Not targetRect.HasValue Then
                    MessageBox.Show(Loc.T("MainForm_Msg_InvalidCartiglioBlock"), Loc.T("MainForm_Dialog_PrintTitle"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Else
                    doPrint(targetRect.Value)
                End If

            Case PrintSetupForm.PrintOrigin.AreaSelezionata
                ' Here printing is deferred: doPrint runs when AreaPicked fires, which is after
                ' OnStampa has already returned.
                Dim cmd As New PickPrintAreaCommand(_canvas)
                AddHandler cmd.AreaPicked, Sub(s, a) doPrint(a)
                StartCommand(cmd)
        End Select
    End Sub

    ' ─── Blocchi: modifica (cambia definizione + dimensioni) ─────────────────

    Private Sub OnEditBlock(sender As Object, e As EventArgs)
        Dim blockRef As BlockReference = Nothing
        ' Only the first BlockReference in the selection is taken, and any other selected entities
        ' are ignored.
        For Each ent In _canvas.SelectedEntities
            If TypeOf ent Is BlockReference Then
                blockRef = CType(ent, BlockReference)
                Exit For
            End If
        Next
        If blockRef Is Nothing Then
            MessageBox.Show(Loc.T("MainForm_Msg_SelectBlockFirst"), Loc.T("MainForm_Dialog_EditBlockTitle"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' A reference without a definition has no geometry to edit, so the edit form is not
        ' opened.
        If blockRef.Definition Is Nothing Then
            MessageBox.Show(Loc.T("MainForm_Msg_BlockNoGeometry"), Loc.T("MainForm_Dialog_EditBlockTitle"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Using form As New EditBloccoForm(blockRef, _canvas)
            form.ShowDialog(Me)
        End Using
    End Sub

    ' ─── Pick Color ──────────────────────────────────────────────────────────
    Private Sub OnPickColor(sender As Object, e As EventArgs)
        ' The dialog opens on the document's current drawing colour.
        Using dlg As New ColorDialog With {.Color = _canvas.Document.CurrentColor}
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                _canvas.Document.CurrentColor = dlg.Color
                ' The old swatch image is kept so it can be disposed only after the button already
                ' shows the new 26-pixel swatch.
                Dim _oldImg As Object = _colorBtn.Image
                _colorBtn.Image = MakeColorSwatchBitmap(26, dlg.Color)
                _oldImg?.Dispose()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Sets the shared hover colour on EntityBase and saves it as ARGB right away, but only when
    ''' settings are loaded. It then invalidates the scene so entities redraw in the new colour.
    ''' </summary>
    Private Sub OnPickHoverColor(sender As Object, e As EventArgs)
        Using dlg As New ColorDialog With {.Color = EntityBase.HoverColor, .FullOpen = True}
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                EntityBase.HoverColor = dlg.Color
                If _settings IsNot Nothing Then
                    _settings.HoverColorArgb = dlg.Color.ToArgb()
                    _settings.Save()
                End If
                _canvas.InvalidateScene()
            End If
        End Using
    End Sub

    ' ─── Layer ──────────────────────────────────────────────────────────────

    Private Sub EnsureDefaultLayersInDocument()
        ' Adds each default layer the document lacks and gives it its default visibility. Layers
        ' already present keep their current visibility.
        For Each ld In AppSettings.DefaultLayers
            ' Operazione idempotente: non lancia l'evento se il layer esiste già
            If Not _canvas.Document.Layers.ContainsKey(ld.Name) Then
                _canvas.Document.EnsureLayer(ld.Name)
                _canvas.Document.Layers(ld.Name).IsVisible = ld.Visible
            End If
        Next
    End Sub

    ' ─── Settings utente ────────────────────────────────────────────────────

    Private Sub LoadUserSettings()
        ' _settings is assigned here. SaveUserSettings and CaptureWindowPlacement return early
        ' while it is still Nothing.
        _settings = UserSettings.Load()
        _canvas.Osnap.OsnapEnabled = _settings.OsnapEnabled
        Dim types As New HashSet(Of OsnapType)()
        ' Osnap types are stored as comma-separated enum names, and entries that fail to parse are
        ' skipped. For example, one valid name plus one misspelled name gives a set of one.
        For Each t As String In _settings.OsnapEnabledTypes.Split(","c)
            Dim parsed As OsnapType
            If [Enum].TryParse(t.Trim(), parsed) Then types.Add(parsed)
        Next
        ' When nothing parses, the canvas keeps its existing enabled types instead of getting an
        ' empty set.
        If types.Count > 0 Then _canvas.Osnap.EnabledTypes = types
        RefreshOsnapButtons()

        ' Snap e Grid
        _canvas.Grid.SnapEnabled = _settings.SnapEnabled
        _btnSnapToggle.Checked = _settings.SnapEnabled
        _lblSnap.Text = If(_settings.SnapEnabled, Loc.T("MainForm_Status_SnapOn"), Loc.T("MainForm_Status_SnapOff"))
        _lblSnap.ForeColor = If(_settings.SnapEnabled, Color.LimeGreen, Color.Gray)
        ' Carica passo griglia (NumericUpDown)
        Dim gs = Math.Min(Math.Max(_settings.GridSpacing, 0.1), 10000.0)
        _canvas.Grid.Spacing = gs
        _nudGridSpacing.Value = CDec(gs)

        ' Colore entità pre-selezione
        EntityBase.HoverColor = Color.FromArgb(_settings.HoverColorArgb)
    End Sub

    ''' <summary>
    ''' Does the reverse of LoadUserSettings. Osnap types are joined with commas in the same name
    ''' form that LoadUserSettings splits and parses.
    ''' </summary>
    Private Sub SaveUserSettings()
        If _settings Is Nothing Then Return
        _settings.OsnapEnabled = _canvas.Osnap.OsnapEnabled
        _settings.OsnapEnabledTypes = String.Join(",", _canvas.Osnap.EnabledTypes.Select(Function(t) t.ToString()))
        _settings.SnapEnabled = _canvas.Grid.SnapEnabled
        _settings.GridSpacing = _canvas.Grid.Spacing
        _settings.HoverColorArgb = EntityBase.HoverColor.ToArgb()
        ' The window placement is written into the same settings object so that one Save persists
        ' everything.
        CaptureWindowPlacement()
        _settings.Save()
    End Sub

    ' ─── Posizione/dimensione finestra ──────────────────────────────────────

    Private Sub ApplyWindowPlacement()
        ' Saved bounds are used only when a usable part of them lies on a current screen. The
        ' state is set to Normal before Bounds is assigned, and the window is maximized afterwards
        ' if it was saved that way.
        If _settings IsNot Nothing AndAlso _settings.HasWindowPlacement Then
            Dim r As New Rectangle(_settings.WindowLeft, _settings.WindowTop,
                                   _settings.WindowWidth, _settings.WindowHeight)
            If IsRectVisibleOnSomeScreen(r) Then
                Me.WindowState = FormWindowState.Normal
                Me.Bounds = r
                If _settings.WindowMaximized Then Me.WindowState = FormWindowState.Maximized
                Return
            End If
        End If
        ' Default: massimizza sullo schermo più grande
        Dim best As Screen = Screen.AllScreens.OrderByDescending(Function(s) CLng(s.Bounds.Width) * s.Bounds.Height).First()
        Me.Bounds = best.WorkingArea
        Me.WindowState = FormWindowState.Maximized
    End Sub

    Private Shared Function IsRectVisibleOnSomeScreen(rect As Rectangle) As Boolean
        ' Empty or negative sizes, such as placement values that were never set, count as not
        ' visible.
        If rect.Width <= 0 OrElse rect.Height <= 0 Then Return False
        For Each scr In Screen.AllScreens
            Dim inter = Rectangle.Intersect(scr.WorkingArea, rect)
            ' A rectangle counts as visible when it overlaps some screen's working area by at
            ' least 120×30 pixels. For example, a window with only 100 pixels across on screen
            ' returns False for that screen.
            If inter.Width >= 120 AndAlso inter.Height >= 30 Then Return True
        Next
        Return False
    End Function

    Private Sub CaptureWindowPlacement()
        If _settings Is Nothing Then Return
        ' When the window is not Normal, RestoreBounds gives the normal-state rectangle. The saved
        ' size is therefore the one to restore to, not the maximized size.
        Dim r As Rectangle = If(Me.WindowState = FormWindowState.Normal,
                                Me.Bounds, Me.RestoreBounds)
        ' A degenerate rectangle leaves the previously saved placement untouched.
        If r.Width <= 0 OrElse r.Height <= 0 Then Return
        _settings.WindowLeft = r.Left
        _settings.WindowTop = r.Top
        _settings.WindowWidth = r.Width
        _settings.WindowHeight = r.Height
        _settings.WindowMaximized = (Me.WindowState = FormWindowState.Maximized)
        _settings.HasWindowPlacement = True
    End Sub

    ' ─── Titolo dinamico ────────────────────────────────────────────────────

    Private Sub UpdateTitle()
        ' The title uses the file name without its extension, or a localized new-drawing label,
        ' and adds " *" while there are unsaved changes.
        Dim drawingName = If(String.IsNullOrEmpty(_canvas.Document.FileName),
            Loc.T("MainForm_Title_NewDrawing"),
            IO.Path.GetFileNameWithoutExtension(_canvas.Document.FileName))
        Dim mod_ = If(_canvas.Document.IsModified, " *", "")
        Me.Text = $"MiniCAD — {drawingName}{mod_}"
    End Sub

    ''' <summary>
    ''' On Yes, OnSave runs first; if the document is still modified afterwards, the close is
    ''' cancelled and settings are not saved.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If _canvas.Document.IsModified Then
            Dim r = MessageBox.Show(Loc.T("MainForm_Msg_UnsavedChangesClose"), "MiniCAD", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
            If r = DialogResult.Yes Then
                OnSave(Me, EventArgs.Empty)
                If _canvas.Document.IsModified Then e.Cancel = True : Return
            End If
            ' Cancel stops the close and skips saving settings. No goes on to close, and so does
            ' Yes once the document has been saved.
            If r = DialogResult.Cancel Then e.Cancel = True : Return
        End If
        SaveUserSettings()
        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>
    ''' The base handler runs first, and shortcuts act only while the canvas does not have focus.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        If _canvas.Focused Then Return
        If e.Control Then
            Select Case e.KeyCode
                ' Ctrl+W and Ctrl+X match an empty case, so they do nothing here.
                Case Keys.W, Keys.X ' Skip
                Case Keys.C : OnCopy(Me, e) : e.Handled = True
                Case Keys.V : OnPaste(Me, e) : e.Handled = True
                Case Keys.Z : OnUndo(Me, e) : e.Handled = True
                Case Keys.Y : OnRedo(Me, e) : e.Handled = True
            End Select
        Else
            Select Case e.KeyCode
                ' Single letters start repeatable drawing commands through factories; W builds its
                ' command with MakeWallCommand.
                Case Keys.L : StartRepeatable(Function() New DrawLineCommand(_canvas))
                Case Keys.C : StartRepeatable(Function() New DrawCircleCommand(_canvas))
                Case Keys.A : StartRepeatable(Function() New DrawArcCommand(_canvas))
                Case Keys.P : StartRepeatable(Function() New DrawPolylineCommand(_canvas))
                Case Keys.R : StartRepeatable(Function() New DrawRectangleCommand(_canvas))
                Case Keys.G : StartRepeatable(Function() New DrawPolygonCommand(_canvas))
                Case Keys.T : StartRepeatable(Function() New DrawTextCommand(_canvas))
                Case Keys.Q : StartRepeatable(Function() New DrawDimensionCommand(_canvas))
                Case Keys.W : StartRepeatable(Function() MakeWallCommand())
                Case Keys.S : OnActivateSelect(Me, e)
                Case Keys.M : OnMoveSelected(Me, e)
                Case Keys.Delete : OnErase(Me, e)
                ' These letters match an empty case and do nothing.
                Case Keys.H, Keys.N, Keys.U, Keys.I, Keys.K, Keys.V, Keys.J, Keys.O ' Skip
                ' F3, F7 and F9 toggle object snap, grid and snap through the same handlers the
                ' toolbar uses.
                Case Keys.F3 : OnToggleOsnap(Me, e)
                Case Keys.F7 : OnToggleGrid(Me, e)
                Case Keys.F9 : OnToggleSnap(Me, e)
            End Select
        End If
    End Sub

    Private Sub OnAbout(sender As Object, e As EventArgs)
        MessageBox.Show(Loc.T("MainForm_Msg_AboutBody"),
                        Loc.T("MainForm_Dialog_AboutTitle"), MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub OnOpenManual(sender As Object, e As EventArgs)
        ' The manual is looked up in the application's startup folder, and a missing file is
        ' reported with its full path.
        Dim path = IO.Path.Combine(Application.StartupPath, "Manuale_MiniKad.pdf")
        If Not IO.File.Exists(path) Then
            MessageBox.Show(Loc.T("MainForm_Msg_ManualNotFound", path), Loc.T("MainForm_Title_Manual"),
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            ' UseShellExecute lets the system open the PDF with its associated viewer; launch
            ' failures are shown as a localized error instead of being thrown.
            Process.Start(New ProcessStartInfo(path) With {.UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show(Loc.T("MainForm_Msg_ManualOpenError", ex.Message), Loc.T("MainForm_Title_Manual"),
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub OnCheckUpdates(sender As Object, e As EventArgs)
        ' Update checking is handed to UpdateChecker.CheckNow, with this form passed in.
        MiniCAD.Updates.UpdateChecker.CheckNow(Me)
    End Sub

    ''' <summary>
    ''' Required method for Designer support - do not modify
    ''' the contents of this method with the code editor.
    ''' </summary>
    Private Sub InitializeComponent()
        SuspendLayout()
        '
        'MainForm
        '
        ClientSize = New Size(1529, 629)
        Name = "MainForm"
        ResumeLayout(False)

    End Sub

End Class
End Namespace
