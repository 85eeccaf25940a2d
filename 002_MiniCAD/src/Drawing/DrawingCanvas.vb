' A WinForms control that hosts a drawing document and routes mouse and keyboard input to one
' active command at a time, with a persistent selection command as the resting state. Painting
' stacks live overlays on top of a cached bitmap. The bitmap holds the grid, all entities drawn
' unselected and, for shaded 3D, a rendered scene. The overlays are selected entities, the
' command's preview, the hover highlight, snap markers and an axis indicator. The cache is rebuilt
' only when a dirty flag is set or a recorded view or document value differs from its snapshot.
' Every command activation saves an undo snapshot, and a snapshot that ends up capturing no change
' is discarded.
Imports System.Drawing.Drawing2D
Imports MiniCAD.Commands
Imports MiniCAD.Entities
Imports MiniCAD.Localization

Namespace MiniCAD.Drawing
Public Class DrawingCanvas
    Inherits UserControl

    Private _Document As New DrawingDocument
    Public ReadOnly Property Document As DrawingDocument
        Get
            Return _Document
        End Get
    End Property

    Private _Viewport As New Viewport
    Public ReadOnly Property Viewport As Viewport
        Get
            Return _Viewport
        End Get
    End Property

    Private _Grid As New GridSystem
    Public ReadOnly Property Grid As GridSystem
        Get
            Return _Grid
        End Get
    End Property

    Private _Viewport3D As New Viewport3D
    Public ReadOnly Property Viewport3D As Viewport3D
        Get
            Return _Viewport3D
        End Get
    End Property

    Private _Osnap As New OsnapSystem
    Public ReadOnly Property Osnap As OsnapSystem
        Get
            Return _Osnap
        End Get
    End Property

    ''' <summary>
    ''' The command that receives all mouse and key input; _selectCmd is created once and reused
    ''' whenever no other command runs.
    ''' </summary>
    Private _currentCommand As CommandBase = Nothing
    Private _selectCmd As SelectCommand
    ''' <summary>
    ''' Entity-list version recorded right after ActivateCommand saved an undo snapshot; if the
    ''' version is unchanged later, that snapshot holds nothing new and is dropped.
    ''' </summary>
    Private _pendingUndoVersion As Integer? = Nothing
    ''' <summary>
    ''' Factory of the last command started through a factory, replayed by Space or Enter while idle
    ''' to create a fresh instance.
    ''' </summary>
    Public Property LastRepeatableCommandFactory As Func(Of CommandBase) = Nothing
    ''' <summary>
    ''' Last left-click or injected world point; base for relative typed coordinates and passed to
    ''' object snap as a reference.
    ''' </summary>
    Private _lastInputPoint As PointF? = Nothing

    ''' <summary>
    ''' Point reported to commands on mouse move: the object-snap hit if any, else the grid-snapped
    ''' cursor. At most one of the two markers is shown at a time.
    ''' </summary>
    Private _snapPt As New PointF(0, 0)
    Private _showSnapMarker As Boolean = False

    Private _osnapCurrent As OsnapPoint? = Nothing
    Private _showOsnapMarker As Boolean = False

    ''' <summary>
    ''' Owner of the current object-snap point, or Nothing while the grid snap is in use.
    ''' </summary>
    Public ReadOnly Property SnappedEntity As EntityBase
        Get
            Return If(_osnapCurrent.HasValue, _osnapCurrent.Value.Owner, Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Middle-button pan and right-button orbit state. _rmMoved turns true only after a drag of
    ''' more than 4 pixels, which separates an orbit from a right click.
    ''' </summary>
    Private _mmPanning As Boolean = False
    Private _mmLastScreen As Point
    Private _rmOrbiting As Boolean = False
    Private _rmLastScreen As Point
    Private _rmMoved As Boolean = False
    ''' <summary>
    ''' The last context menu shown; kept so it can be disposed when replaced or when the control is
    ''' disposed.
    ''' </summary>
    Private _contextMenu As ContextMenuStrip = Nothing

    Private ReadOnly _snapCrosshairPen As New Pen(Color.Yellow, 1.0F)
    Private ReadOnly _axisRedPen As New Pen(Color.Red, 2.0F)
    Private ReadOnly _axisGreenPen As New Pen(Color.LimeGreen, 2.0F)
    Private ReadOnly _axisFont As New Font("Arial", 8.0F)

    ''' <summary>
    ''' Background bitmap reused across paints. _bgDirty forces a rebuild for changes that none of
    ''' the snapshot fields below reflect.
    ''' </summary>
    Private _bgCache As Bitmap = Nothing
    Private _bgDirty As Boolean = True
    Public Property FastPreviewMode As Boolean = False

    ''' <summary>
    ''' Values the cache was last built with. NaN and -1 differ from every real value, so the first
    ''' comparison always reports a change.
    ''' </summary>
    Private _bgDocVer As Integer = -1
    Private _bgVpOx As Double = Double.NaN
    Private _bgVpOy As Double = Double.NaN
    Private _bgVpSc As Double = Double.NaN
    Private _bgVpW As Integer = -1
    Private _bgVpH As Integer = -1
    Private _bgAz As Double = Double.NaN
    Private _bgEl As Double = Double.NaN
    Private _bg3D As Boolean = False
    Private _bgRenderMode As RenderMode3D = RenderMode3D.Wireframe
    Private _bgGrid As Boolean = True
    Private _bgGridSp As Double = Double.NaN

    Public Event CoordinatesChanged(sender As Object, worldX As Double, worldY As Double)
    Public Event PromptChanged(sender As Object, prompt As String)
    Public Event SelectionChanged(sender As Object, count As Integer)
    Public Event DocumentChanged(sender As Object, e As EventArgs)
    Public Event CommandModeChanged(sender As Object, isSelectMode As Boolean)

    ''' <summary>
    ''' Double buffering plus user painting avoids flicker, and ResizeRedraw repaints the whole
    ''' control on each size change.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer Or
                    ControlStyles.AllPaintingInWmPaint Or
                    ControlStyles.UserPaint Or
                    ControlStyles.ResizeRedraw, True)
        Me.BackColor = Color.FromArgb(30, 30, 40)
        Me.Cursor = Cursors.Cross

        ' The selection command lives as long as the control; its selection list is forwarded as a
        ' count only.
        _selectCmd = New SelectCommand(Me)
        AddHandler _selectCmd.SelectionChanged,
            Sub(s, list) RaiseEvent SelectionChanged(Me, list.Count)

        ' Activating here takes the first undo snapshot, so the initial document state can be
        ' undone to.
        ActivateCommand(_selectCmd)
    End Sub

    ''' <summary>
    ''' Storing the factory rather than the instance lets a repeat start a new command with clean
    ''' state.
    ''' </summary>
    Public Sub ActivateCommand(factory As Func(Of CommandBase))
        LastRepeatableCommandFactory = factory
        ActivateCommand(factory.Invoke())
    End Sub

    ''' <summary>
    ''' Steps run in a fixed order: drop an unused previous snapshot, save a new one, record its
    ''' version, then swap and activate the command.
    ''' </summary>
    Public Sub ActivateCommand(cmd As CommandBase)
        ' If nothing changed since the previous activation saved its snapshot, that snapshot
        ' duplicates the one about to be saved and is discarded.
        If _pendingUndoVersion.HasValue AndAlso Document.EntityListVersion = _pendingUndoVersion.Value Then
            Document.DiscardLastUndoState()
        End If

        ' Every activation snapshots the document, so undo returns to the state just before the
        ' command began.
        Document.SaveUndoState()
        _pendingUndoVersion = Document.EntityListVersion
        _lastInputPoint = Nothing

        ' Handlers are swapped and the old command deactivated only when a different existing
        ' command is replaced. Re-activating the same instance keeps its handlers and just calls
        ' Activate again.
        If _currentCommand IsNot Nothing AndAlso _currentCommand IsNot cmd Then
            RemoveHandler _currentCommand.CommandFinished, AddressOf OnCommandFinished
            RemoveHandler _currentCommand.CommandCancelled, AddressOf OnCommandCancelled
            RemoveHandler _currentCommand.PromptChanged, AddressOf OnPromptChanged
            _currentCommand.Deactivate()
            _currentCommand = cmd
            AddHandler _currentCommand.CommandFinished, AddressOf OnCommandFinished
            AddHandler _currentCommand.CommandCancelled, AddressOf OnCommandCancelled
            AddHandler _currentCommand.PromptChanged, AddressOf OnPromptChanged
        End If

        ' Repeated here to cover the case where no command was active before.
        _currentCommand = cmd
        _currentCommand.Activate()
        Me.Focus()

        ' Listeners learn whether the canvas is back in selection mode.
        RaiseEvent CommandModeChanged(Me, cmd Is _selectCmd)
    End Sub

    Public ReadOnly Property IsIdle As Boolean
        Get
            Return (_currentCommand Is Nothing OrElse _currentCommand Is _selectCmd)
        End Get
    End Property

    ''' <summary>
    ''' Relative input: with last point (10, 5), typing (3, -2) yields (13, 3). With no earlier
    ''' point the values are used as absolute coordinates (3, -2).
    ''' </summary>
    Public Function ResolveTypedPoint(dx As Double, dy As Double) As PointF
        If _lastInputPoint.HasValue Then
            Return New PointF(CSng(_lastInputPoint.Value.X + dx),
                              CSng(_lastInputPoint.Value.Y + dy))
        End If
        Return New PointF(CSng(dx), CSng(dy))
    End Function

    ''' <summary>
    ''' Simulates a left click at the screen position of a typed world point. The command receives
    ''' the exact world point, with no grid or object snap applied.
    ''' </summary>
    Public Sub InjectPoint(worldPt As PointF)
        If _currentCommand Is Nothing Then Return
        Dim screenPt = Viewport.WorldToScreen(worldPt)
        Dim e As New MouseEventArgs(MouseButtons.Left, 1, CInt(screenPt.X), CInt(screenPt.Y), 0)
        _currentCommand.OnMouseDown(e, worldPt)
        _lastInputPoint = worldPt
        InvalidateScene()
    End Sub

    Public Function Undo() As Boolean
        ' A running command is cancelled first so it stops working on state the undo is about to
        ' replace.
        If Not IsIdle Then _currentCommand.Cancel()
        ' The snapshot taken when the select command came back holds the current state: while
        ' nothing has changed since, it is dropped, so this undo reaches the last command.
        If _pendingUndoVersion.HasValue AndAlso Document.EntityListVersion = _pendingUndoVersion.Value Then Document.DiscardLastUndoState()
        ' Cleared so the next activation cannot match a stale version and discard a snapshot taken
        ' after this undo.
        _pendingUndoVersion = Nothing
        If Not Document.Undo() Then Return False
        ' The selection is cleared because the restored entities may differ from those that were
        ' selected.
        _selectCmd.ClearSelection()
        InvalidateScene()
        Return True
    End Function

    Public Function Redo() As Boolean
        ' Unlike Undo, this leaves the pending snapshot version untouched.
        If Not IsIdle Then _currentCommand.Cancel()
        If Not Document.Redo() Then Return False
        _selectCmd.ClearSelection()
        InvalidateScene()
        Return True
    End Function

    ''' <summary>
    ''' Returning to selection mode saves a snapshot that includes the finished command's result.
    ''' </summary>
    Private Sub OnCommandFinished(sender As Object, e As EventArgs)
        ActivateCommand(_selectCmd)
    End Sub

    ''' <summary>
    ''' A cancel also empties the selection and resets the status prompt to the localized ready
    ''' text.
    ''' </summary>
    Private Sub OnCommandCancelled(sender As Object, e As EventArgs)
        _selectCmd.ClearSelection()
        ActivateCommand(_selectCmd)
        RaiseEvent PromptChanged(Me, Loc.T("DrawingCanvas_Status_Ready"))
    End Sub

    Private Sub OnPromptChanged(sender As Object, prompt As String)
        RaiseEvent PromptChanged(Me, prompt)
    End Sub

    Public ReadOnly Property CurrentCommand As CommandBase
        Get
            Return _currentCommand
        End Get
    End Property

    ''' <summary>
    ''' Returns the selection command's own list rather than a copy made here.
    ''' </summary>
    Public ReadOnly Property SelectedEntities As List(Of EntityBase)
        Get
            Return _selectCmd.SelectedEntities
        End Get
    End Property

    Public Sub ClearSelection()
        _selectCmd.ClearSelection()
    End Sub

    ''' <summary>
    ''' Marks the cache dirty as well as repainting. Entity edits that keep the entity-list version
    ''' would otherwise leave a stale cache on screen.
    ''' </summary>
    Public Sub InvalidateScene()
        _bgDirty = True
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics

        ' The cached background is drawn first, and everything after this is drawn over it on each
        ' paint.
        If NeedsCacheRebuild() Then RebuildCache()

        If _bgCache IsNot Nothing Then
            g.DrawImageUnscaled(_bgCache, 0, 0)
        End If

        g.SmoothingMode = SmoothingMode.AntiAlias
        ' These shared contexts are set only for entity drawing and cleared afterwards (the 3D
        ' context at the end of this method).
        Viewport3DContext.Current = Me.Viewport3D
        DrawingUnitsContext.Current = Document.Units
        BlockDefinition.ActiveLayers = Document.Layers

        ' The cache drew every entity unselected, so only selected entities are redrawn here to
        ' show their highlight. Entities the command is previewing are skipped so they are not
        ' drawn twice.
        For Each entity In Document.Entities
            If Not entity.IsSelected Then Continue For
            If _currentCommand IsNot Nothing AndAlso
               _currentCommand.IsHandlingPreviewFor(entity) Then Continue For

            Dim layer As LayerInfo = Nothing
            ' An entity whose layer is not in the layer table is still drawn; only a known hidden
            ' layer skips it.
            If Document.Layers.TryGetValue(entity.Layer, layer) AndAlso Not layer.IsVisible Then Continue For

            ' A failing entity is swallowed so the rest of the overlay still paints.
            Try
                entity.Draw(g, Me.Viewport)
            Catch
            End Try
        Next

        BlockDefinition.ActiveLayers = Nothing

        If _currentCommand IsNot Nothing Then
            _currentCommand.DrawPreview(g, Me.Viewport)
        End If

        ' Hover highlight applies only in selection mode and only to an unselected entity. As
        ' above, a missing layer counts as visible.
        If _currentCommand Is _selectCmd Then
            Dim hv = _selectCmd.HoverEntity
            If hv IsNot Nothing AndAlso Not hv.IsSelected Then
                Dim hvLayer As LayerInfo = Nothing
                If Not Document.Layers.TryGetValue(hv.Layer, hvLayer) OrElse hvLayer.IsVisible Then
                    Try
                        BlockDefinition.ActiveLayers = Document.Layers
                        hv.Draw(g, Me.Viewport)
                    Catch
                    End Try
                    BlockDefinition.ActiveLayers = Nothing
                End If
            End If
        End If

        Viewport3DContext.Current = Nothing

        ' Snap markers and the axis indicator are drawn last so they stay on top of previews.
        If _showSnapMarker Then
            DrawSnapCrosshair(g, Me.Viewport.WorldToScreen(_snapPt))
        End If
        If _showOsnapMarker AndAlso _osnapCurrent.HasValue Then
            Osnap.DrawSnapMarker(g, _osnapCurrent.Value, Me.Viewport)
        End If
        DrawAxisIndicator(g)
    End Sub

    ''' <summary>
    ''' Any single difference triggers a rebuild. Mouse moves without a view change therefore reuse
    ''' the cache and repaint overlays only.
    ''' </summary>
    Private Function NeedsCacheRebuild() As Boolean
        If _bgDirty Then Return True
        If _bgCache Is Nothing Then Return True
        If _bgCache.Width <> Me.Width OrElse _bgCache.Height <> Me.Height Then Return True
        If _bgDocVer <> Document.EntityListVersion Then Return True
        If _bgVpOx <> Me.Viewport.OriginX OrElse _bgVpOy <> Me.Viewport.OriginY Then Return True
        If _bgVpSc <> Me.Viewport.Scale Then Return True
        If _bgVpW <> Me.Width OrElse _bgVpH <> Me.Height Then Return True
        If _bgAz <> Me.Viewport3D.AzimuthDeg OrElse _bgEl <> Me.Viewport3D.ElevationDeg Then Return True
        If _bg3D <> Me.Viewport3D.Is3DViewActive Then Return True
        If _bgRenderMode <> Me.Viewport3D.RenderMode Then Return True
        If _bgGrid <> Grid.GridVisible OrElse _bgGridSp <> Grid.Spacing Then Return True
        Return False
    End Function

    Private Sub RebuildCache()
        ' Clamped to 1 because a Bitmap cannot have zero width or height, which a minimized
        ' control can report.
        Dim w = Math.Max(1, Me.Width)
        Dim h = Math.Max(1, Me.Height)

        ' The existing bitmap is reused when its size matches, avoiding an allocation on every
        ' rebuild.
        If _bgCache IsNot Nothing Then
            If _bgCache.Width <> w OrElse _bgCache.Height <> h Then
                _bgCache.Dispose()
                _bgCache = Nothing
            End If
        End If
        If _bgCache Is Nothing Then
            _bgCache = New Bitmap(w, h, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
        End If

        Using cg = Graphics.FromImage(_bgCache)
            ' Fast preview trades antialiasing and ClearType text for speed and also skips the
            ' shaded 3D pass below.
            If FastPreviewMode Then
                cg.SmoothingMode = SmoothingMode.HighSpeed
                cg.TextRenderingHint = System.Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit
            Else
                cg.SmoothingMode = SmoothingMode.AntiAlias
                cg.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
            End If

            ' Background color first, then the grid, so entities draw over the grid.
            cg.Clear(Me.BackColor)
            Grid.Draw(cg, Me.Viewport)

            Viewport3DContext.Current = Me.Viewport3D
            DrawingUnitsContext.Current = Document.Units
            BlockDefinition.ActiveLayers = Document.Layers

            For Each entity As EntityBase In Document.Entities
                Dim layer As LayerInfo = Nothing
                If Document.Layers.TryGetValue(entity.Layer, layer) AndAlso Not layer.IsVisible Then Continue For
                ' Selection and hover flags are cleared only while drawing into the cache and
                ' restored in Finally even if Draw throws. The highlighted look is then drawn live
                ' in OnPaint.
                Dim wasSel = entity.IsSelected
                Dim wasHov = entity.IsHovered
                entity.IsSelected = False
                entity.IsHovered = False
                Try
                    entity.Draw(cg, Me.Viewport)
                Catch
                Finally
                    entity.IsSelected = wasSel
                    entity.IsHovered = wasHov
                End Try
            Next

            ' A shaded 3D view is rendered over the wireframe entities in the cache, but only
            ' outside fast preview and outside wireframe mode.
            If Me.Viewport3D.Is3DViewActive AndAlso Me.Viewport3D.RenderMode <> RenderMode3D.Wireframe AndAlso Not FastPreviewMode Then
                Renderer3D.DrawScene(cg, _bgCache, Me.Viewport, Me.Viewport3D,
                                     Me.BackColor, Document.Entities, Document.Layers)
            End If
            BlockDefinition.ActiveLayers = Nothing
            Viewport3DContext.Current = Nothing
        End Using

        ' Recording the values used for this build lets NeedsCacheRebuild detect the next relevant
        ' change.
        _bgDocVer = Document.EntityListVersion
        _bgVpOx = Me.Viewport.OriginX
        _bgVpOy = Me.Viewport.OriginY
        _bgVpSc = Me.Viewport.Scale
        _bgVpW = Me.Width
        _bgVpH = Me.Height
        _bgAz = Me.Viewport3D.AzimuthDeg
        _bgEl = Me.Viewport3D.ElevationDeg
        _bg3D = Me.Viewport3D.Is3DViewActive
        _bgRenderMode = Me.Viewport3D.RenderMode
        _bgGrid = Grid.GridVisible
        _bgGridSp = Grid.Spacing
        _bgDirty = False
    End Sub

    ''' <summary>
    ''' Frees the cache bitmap, drawing resources, the snap system, the selection command and the
    ''' last context menu.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            If _bgCache IsNot Nothing Then
                _bgCache.Dispose()
                _bgCache = Nothing
            End If
            _snapCrosshairPen.Dispose()
            _axisRedPen.Dispose()
            _axisGreenPen.Dispose()
            _axisFont.Dispose()
            Osnap.Dispose()
            _selectCmd.Dispose()
            ReplaceContextMenu(Nothing)
        End If
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' An 8-pixel-radius cross with a 6×6 square centred on the grid-snapped point.
    ''' </summary>
    Private Sub DrawSnapCrosshair(g As Graphics, screenPt As PointF)
        Dim sz As Single = 8.0F
        g.DrawLine(_snapCrosshairPen, CSng(screenPt.X - sz), screenPt.Y, CSng(screenPt.X + sz), screenPt.Y)
        g.DrawLine(_snapCrosshairPen, screenPt.X, CSng(screenPt.Y - sz), screenPt.X, CSng(screenPt.Y + sz))
        g.DrawRectangle(_snapCrosshairPen, screenPt.X - 3.0F, screenPt.Y - 3.0F, 6.0F, 6.0F)
    End Sub

    ''' <summary>
    ''' Fixed screen position: 90 pixels from the left and 40 from the bottom, with 25-pixel arms. Y
    ''' is drawn upward by subtracting from screen Y.
    ''' </summary>
    Private Sub DrawAxisIndicator(g As Graphics)
        Dim origin As New PointF(90, Me.Height - 40)
        Dim len As Single = 25.0F
        g.DrawLine(_axisRedPen, origin, New PointF(origin.X + len, origin.Y))
        g.DrawString("X", _axisFont, Brushes.Red, origin.X + len + 2, origin.Y - 6)
        g.DrawLine(_axisGreenPen, origin, New PointF(origin.X, origin.Y - len))
        g.DrawString("Y", _axisFont, Brushes.LimeGreen, origin.X + 4, origin.Y - len - 14)
    End Sub

    ''' <summary>
    ''' The viewport is told the new canvas size before the cache is rebuilt at that size.
    ''' </summary>
    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        Viewport.CanvasWidth = Me.Width
        Viewport.CanvasHeight = Me.Height
        _bgDirty = True
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)

        ' Panning moves the view by the pixel delta since the last move and marks the cache dirty;
        ' no snapping or command input happens during a pan.
        If _mmPanning Then
            Dim dx = e.X - _mmLastScreen.X
            Dim dy = e.Y - _mmLastScreen.Y
            Viewport.PanByPixels(dx, dy)
            _mmLastScreen = e.Location
            _bgDirty = True
            Me.Invalidate()
            Return
        End If

        ' With the right button held, orbiting waits until the pointer has moved more than 4
        ' pixels from the press point. It applies 0.5° per pixel, and elevation is clamped to
        ' ±89°. For example, 80° with dy = -30 gives 95°, stored as 89°.
        If _rmOrbiting Then
            If Me.Viewport3D.Is3DViewActive Then
                Dim dx = e.X - _rmLastScreen.X
                Dim dy = e.Y - _rmLastScreen.Y
                If Math.Abs(dx) > 4 OrElse Math.Abs(dy) > 4 Then _rmMoved = True
                If _rmMoved Then
                    Viewport3D.AzimuthDeg += dx * 0.5
                    Viewport3D.ElevationDeg = Math.Max(-89.0, Math.Min(89.0, Viewport3D.ElevationDeg - dy * 0.5))
                    Viewport3D.UpdateCoefficients()
                    _rmLastScreen = e.Location
                    Me.Cursor = Cursors.SizeAll
                    _bgDirty = True
                    Me.Invalidate()
                    Return
                End If
            End If
        Else
            ' Object snap takes priority over grid snap. The grid-snapped point is computed every
            ' time but used only when no object snap is found.
            Dim world As PointF = Viewport.ScreenToWorld(e.X, e.Y)
            Dim snapped As PointF = Grid.Snap(world)
            Dim snapHit = Osnap.FindSnapPoint(world, Viewport, Document.Entities, _lastInputPoint)

            If snapHit.HasValue Then
                Dim displayPt = snapHit.Value.Point
                _osnapCurrent = snapHit
                _showOsnapMarker = True
                _showSnapMarker = False
                _snapPt = displayPt
            Else
                _osnapCurrent = Nothing
                _showOsnapMarker = False
                _showSnapMarker = Grid.SnapEnabled
                _snapPt = snapped
            End If

            RaiseEvent CoordinatesChanged(Me, _snapPt.X, _snapPt.Y)
            _currentCommand?.OnMouseMove(e, _snapPt)
            ' A plain Invalidate reuses the cache, because cursor moves change only overlays.
            Me.Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Focus is taken on every press so key input reaches the active command.
        Me.Focus()

        ' Middle and right presses only start pan or orbit tracking; commands never receive them
        ' here.
        If e.Button = MouseButtons.Middle Then
            _mmPanning = True
            _mmLastScreen = e.Location
            Me.Cursor = Cursors.Hand
            Return
        End If

        If e.Button = MouseButtons.Right Then
            _rmOrbiting = True
            _rmLastScreen = e.Location
            _rmMoved = False
            Return
        End If

        Dim world As PointF = Viewport.ScreenToWorld(e.X, e.Y)
        ' Uses the object-snap point found on the last move, else the grid-snapped click position.
        Dim usedPt As PointF = If(_osnapCurrent.HasValue, _osnapCurrent.Value.Point, Grid.Snap(world))

        _currentCommand?.OnMouseDown(e, usedPt)

        If e.Button = MouseButtons.Left Then
            ' Only left clicks become the base for relative typed coordinates.
            _lastInputPoint = usedPt
        End If

        ' Raised on every press while the document is in a modified state, not only on the press
        ' that changed it.
        If Document.IsModified Then RaiseEvent DocumentChanged(Me, EventArgs.Empty)
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If e.Button = MouseButtons.Middle Then
            _mmPanning = False
            Me.Cursor = Cursors.Cross
            Return
        End If
        If e.Button = MouseButtons.Right Then
            Dim wasOrbiting = _rmMoved
            _rmOrbiting = False
            _rmMoved = False
            Me.Cursor = Cursors.Cross
            ' A right click without a drag tries the menus in order: block, wall, other entity.
            ' The first menu that finds a target wins. Otherwise the command receives a
            ' right-button press with a grid-snapped point, ignoring object snap.
            If Not wasOrbiting Then
                Dim worldPt = Viewport.ScreenToWorld(e.X, e.Y)
                Dim snappedRM = Grid.Snap(worldPt)
                If ShowBlockContextMenu(e.Location, worldPt) Then Return
                If ShowWallContextMenu(e.Location, worldPt) Then Return
                If ShowGenericEntityContextMenu(e.Location, worldPt) Then Return
                _currentCommand?.OnMouseDown(
                    New MouseEventArgs(MouseButtons.Right, 1, e.X, e.Y, 0), snappedRM)
            End If
            Return
        End If
        ' Releases of other buttons reach the command with the same snap rule as presses.
        Dim world As PointF = Viewport.ScreenToWorld(e.X, e.Y)
        Dim usedPt As PointF = If(_osnapCurrent.HasValue, _osnapCurrent.Value.Point, Grid.Snap(world))
        _currentCommand?.OnMouseUp(e, usedPt)
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        ' Each positive wheel step zooms in by 1.2 around the cursor; any other delta zooms out by
        ' the inverse.
        Dim factor = If(e.Delta > 0, 1.2, 1.0 / 1.2)
        Viewport.ZoomAt(e.X, e.Y, factor)
        _bgDirty = True
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        ' While idle, Space or Enter repeats the last command through its factory instead of
        ' reaching the selection command.
        If IsIdle Then
            If (e.KeyCode = Keys.Space OrElse e.KeyCode = Keys.Enter) AndAlso LastRepeatableCommandFactory IsNot Nothing Then
                e.Handled = True
                ActivateCommand(LastRepeatableCommandFactory)
                Return
            End If
        End If
        _currentCommand?.OnKeyDown(e)
    End Sub

    Public Event CoordinateTypingStarted(sender As Object, ch As Char)

    Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
        MyBase.OnKeyPress(e)
        ' During a drawing command, coordinate characters start typed coordinate entry instead of
        ' reaching the command, unless the command asks for raw key presses.
        If _currentCommand IsNot Nothing AndAlso _currentCommand IsNot _selectCmd AndAlso
           Not _currentCommand.WantsRawKeyPress() AndAlso IsCoordinateChar(e.KeyChar) Then
            RaiseEvent CoordinateTypingStarted(Me, e.KeyChar)
            Return
        End If
        _currentCommand?.OnKeyPress(e)
    End Sub

    Private Shared Function IsCoordinateChar(c As Char) As Boolean
        ' Digits, minus, decimal point and the comma separator between X and Y.
        Return Char.IsDigit(c) OrElse c = "-"c OrElse c = "."c OrElse c = ","c
    End Function

    ''' <summary>
    ''' Marking these keys as input keys makes them reach OnKeyDown rather than being consumed by
    ''' form navigation.
    ''' </summary>
    Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
        Select Case keyData And Keys.KeyCode
            Case Keys.Back, Keys.Return, Keys.Escape, Keys.Space, Keys.Delete
                Return True
        End Select
        Return MyBase.IsInputKey(keyData)
    End Function

    Public Sub ZoomFit()
        ' The canvas size is refreshed first so the fit uses the current control dimensions.
        Viewport.CanvasWidth = Me.Width
        Viewport.CanvasHeight = Me.Height
        Dim bb = Document.GetBoundingBox()
        If bb.HasValue Then
            ' In 3D, all eight corners of the box (Z from the document range, or 0 when there is
            ' none) are projected to the view plane, and the fit uses their 2D extent.
            If Me.Viewport3D.Is3DViewActive Then
                Dim zR = Document.GetZRange()
                Dim zMin = If(zR.HasValue, zR.Value.Item1, 0.0)
                Dim zMax = If(zR.HasValue, zR.Value.Item2, 0.0)
                Dim sMinX As Double = Double.MaxValue, sMinY As Double = Double.MaxValue
                Dim sMaxX As Double = Double.MinValue, sMaxY As Double = Double.MinValue
                For Each wx As Double In New Double() {bb.Value.Left, bb.Value.Right}
                    For Each wy As Double In New Double() {bb.Value.Top, bb.Value.Bottom}
                        For Each wz As Double In New Double() {zMin, zMax}
                            Dim sp = Me.Viewport3D.ProjectToPlane(wx, wy, wz)
                            sMinX = Math.Min(sMinX, sp.X)
                            sMaxX = Math.Max(sMaxX, sp.X)
                            sMinY = Math.Min(sMinY, sp.Y)
                            sMaxY = Math.Max(sMaxY, sp.Y)
                        Next
                    Next
                Next
                Viewport.ZoomToRect(sMinX, sMinY, sMaxX, sMaxY)
            Else
                Viewport.ZoomToRect(bb.Value.Left, bb.Value.Top, bb.Value.Right, bb.Value.Bottom)
            End If
        Else
            ' An empty document falls back to the same default view as ResetView.
            Viewport.Scale = 0.1
            Viewport.CenterOnOrigin()
        End If
        _bgDirty = True
        Me.Invalidate()
    End Sub

    Public Sub ZoomIn()
        ' Zooms by 1.4 about the control centre; ZoomOut applies the inverse factor.
        Viewport.ZoomAt(Me.Width / 2.0, Me.Height / 2.0, 1.4)
        _bgDirty = True
        Me.Invalidate()
    End Sub

    Public Sub ZoomOut()
        Viewport.ZoomAt(Me.Width / 2.0, Me.Height / 2.0, 1.0 / 1.4)
        _bgDirty = True
        Me.Invalidate()
    End Sub

    Public Sub ResetView()
        Viewport.Scale = 0.1
        Viewport.CenterOnOrigin()
        _bgDirty = True
        Me.Invalidate()
    End Sub

    Private Function ShowWallContextMenu(screenPt As Point, worldPt As PointF) As Boolean
        Dim wall As WallEntity = Nothing
        ' With a selection, only the first selected wall counts, even if another wall lies under
        ' the cursor. Otherwise the first wall in document order within 8 screen pixels is picked.
        If _selectCmd.SelectedEntities.Count > 0 Then
            wall = _selectCmd.SelectedEntities.OfType(Of WallEntity)().FirstOrDefault()
        Else
            Dim tol = Me.Viewport.ScreenLenToWorld(8)
            For Each e In Document.Entities
                Dim w = TryCast(e, WallEntity)
                If w IsNot Nothing AndAlso w.HitTest(worldPt, tol) Then
                    wall = w
                    Exit For
                End If
            Next
        End If
        If wall Is Nothing Then Return False

        Dim menu As New ContextMenuStrip()
        menu.BackColor = Color.FromArgb(45, 45, 60)
        menu.ForeColor = Color.White

        Dim miDelete As New ToolStripMenuItem(Loc.T("Common_Delete")) With {
            .BackColor = Color.FromArgb(45, 45, 60), .ForeColor = Color.White}
        Dim miSep As New ToolStripSeparator()
        Dim miEditWall As New ToolStripMenuItem(Loc.T("DrawingCanvas_Menu_EditWall")) With {
            .BackColor = Color.FromArgb(45, 45, 60), .ForeColor = Color.White}
        Dim miEditProps As New ToolStripMenuItem(Loc.T("DrawingCanvas_Menu_EditProperties")) With {
            .BackColor = Color.FromArgb(45, 45, 60), .ForeColor = Color.White}

        ' The handlers capture the chosen wall, so each action targets that entity even if the
        ' selection changes while the menu is open.
        AddHandler miDelete.Click, Sub(s, ev)
            Document.RemoveEntity(wall) : InvalidateScene()
            RaiseEvent DocumentChanged(Me, EventArgs.Empty) : End Sub
        AddHandler miEditWall.Click, Sub(s, ev)
            Using dlg As New WallEditDialog(wall)
                If dlg.ShowDialog(FindForm()) = DialogResult.OK Then
                    InvalidateScene() : RaiseEvent DocumentChanged(Me, EventArgs.Empty) : End If : End Using : End Sub
        AddHandler miEditProps.Click, Sub(s, ev)
            Using dlg As New EntityPropertiesDialog(wall, Document)
                If dlg.ShowDialog(FindForm()) = DialogResult.OK Then
                    InvalidateScene() : RaiseEvent DocumentChanged(Me, EventArgs.Empty) : End If : End Using : End Sub

        menu.Items.AddRange(New ToolStripItem() {miDelete, miSep, miEditWall, miEditProps})
        ' Replacing disposes the previous menu, so the control holds at most one at a time.
        ReplaceContextMenu(menu)
        menu.Show(Me, screenPt)
        Return True
    End Function

    Private Function ShowBlockContextMenu(screenPt As Point, worldPt As PointF) As Boolean
        Dim blockRef As BlockReference = Nothing
        If _selectCmd.SelectedEntities.Count > 0 Then
            blockRef = _selectCmd.SelectedEntities.OfType(Of BlockReference)().FirstOrDefault()
        Else
            Dim tol = Me.Viewport.ScreenLenToWorld(8)
            ' Searched from the end of the entity list, so the last-added block wins where blocks
            ' overlap.
            For i = Document.Entities.Count - 1 To 0 Step -1
                Dim br = TryCast(Document.Entities(i), BlockReference)
                If br IsNot Nothing AndAlso br.HitTest(worldPt, tol) Then
                    blockRef = br : Exit For
                End If
            Next
        End If
        If blockRef Is Nothing Then Return False

        Dim menu As New ContextMenuStrip()
        menu.BackColor = Color.FromArgb(45, 45, 60)
        menu.ForeColor = Color.White

        Dim _i As Func(Of String, ToolStripMenuItem) =
        Function(txt As String) New ToolStripMenuItem(txt) With {
            .BackColor = Color.FromArgb(45, 45, 60), .ForeColor = Color.White}

        Dim miDelete As ToolStripMenuItem = _i(Loc.T("Common_Delete"))
        Dim miSepDel As New ToolStripSeparator()
        Dim miExplode As ToolStripMenuItem = _i(Loc.T("DrawingCanvas_Menu_Explode"))
        Dim miExplodeAll As ToolStripMenuItem = _i(Loc.T("DrawingCanvas_Menu_ExplodeAll"))
        Dim miSepAttr As New ToolStripSeparator()
        Dim miAttributes As ToolStripMenuItem = _i(Loc.T("DrawingCanvas_Menu_Attributes"))
        Dim miProperties As ToolStripMenuItem = _i(Loc.T("DrawingCanvas_Menu_Properties"))
        Dim miDetails As ToolStripMenuItem = _i(Loc.T("DrawingCanvas_Menu_Details"))
        Dim miEditProps As ToolStripMenuItem = _i(Loc.T("DrawingCanvas_Menu_EditProperties"))

        ' Without a definition there is nothing to explode, so both explode items are disabled.
        Dim hasDef = blockRef.Definition IsNot Nothing
        miExplode.Enabled = hasDef
        miExplodeAll.Enabled = hasDef

        AddHandler miDelete.Click, Sub(s, ev)
            Document.RemoveEntity(blockRef) : InvalidateScene()
            RaiseEvent DocumentChanged(Me, EventArgs.Empty) : End Sub
        AddHandler miExplode.Click, Sub(s, ev)
            ' A single-level explode: nested block references in the definition stay as block
            ' references.
            Dim parts = blockRef.Definition.Explode(
                            blockRef.InsertionPoint, blockRef.ScaleX, blockRef.ScaleY,
                            blockRef.RotationDeg, blockRef.Layer, blockRef.InsertionZ, blockRef.MirrorZ)
            ' The reference is removed before its parts are added, in one handler call.
            Document.RemoveEntity(blockRef)
            For Each p In parts : Document.AddEntity(p) : Next
            InvalidateScene() : RaiseEvent DocumentChanged(Me, EventArgs.Empty) : End Sub
        AddHandler miExplodeAll.Click, Sub(s, ev)
            Dim parts = DeepExplode(blockRef)
            Document.RemoveEntity(blockRef)
            For Each p In parts : Document.AddEntity(p) : Next
            InvalidateScene() : RaiseEvent DocumentChanged(Me, EventArgs.Empty) : End Sub
        AddHandler miAttributes.Click, Sub(s, ev)
            Using dlg As New BlockAttributesDialog(blockRef) : dlg.ShowDialog(FindForm()) : End Using : End Sub
        AddHandler miProperties.Click, Sub(s, ev)
            Using dlg As New BlockPropertiesDialog(blockRef) : dlg.ShowDialog(FindForm()) : End Using : End Sub
        AddHandler miDetails.Click, Sub(s, ev)
            Using dlg As New ArticleDetailsDialog(Document, blockRef) : dlg.ShowDialog(FindForm()) : End Using : End Sub
        AddHandler miEditProps.Click, Sub(s, ev)
            Using dlg As New EntityPropertiesDialog(blockRef, Document)
                If dlg.ShowDialog(FindForm()) = DialogResult.OK Then
                    InvalidateScene() : RaiseEvent DocumentChanged(Me, EventArgs.Empty) : End If : End Using : End Sub

        menu.Items.AddRange(New ToolStripItem() {miDelete, miSepDel, miExplode, miExplodeAll,
                                                 miSepAttr, miAttributes, miProperties, miDetails, miEditProps})
        ReplaceContextMenu(menu)
        menu.Show(Me, screenPt)
        Return True
    End Function

    Private Function ShowGenericEntityContextMenu(screenPt As Point, worldPt As PointF) As Boolean
        Dim entity As EntityBase = Nothing
        If _selectCmd.SelectedEntities.Count > 0 Then
            ' Walls and blocks are excluded because the two earlier menus handle them.
            entity = _selectCmd.SelectedEntities.FirstOrDefault(
                Function(e) TypeOf e IsNot WallEntity AndAlso TypeOf e IsNot BlockReference)
        Else
            Dim tol = Me.Viewport.ScreenLenToWorld(8)
            For Each e In Document.Entities
                If TypeOf e Is WallEntity OrElse TypeOf e Is BlockReference Then Continue For
                If e.HitTest(worldPt, tol) Then
                    entity = e : Exit For
                End If
            Next
        End If
        If entity Is Nothing Then Return False

        Dim menu As New ContextMenuStrip()
        menu.BackColor = Color.FromArgb(45, 45, 60)
        menu.ForeColor = Color.White

        Dim miDelete As New ToolStripMenuItem(Loc.T("Common_Delete")) With {
            .BackColor = Color.FromArgb(45, 45, 60), .ForeColor = Color.White}
        Dim miSep As New ToolStripSeparator()
        Dim miEditProps As New ToolStripMenuItem(Loc.T("DrawingCanvas_Menu_EditProperties")) With {
            .BackColor = Color.FromArgb(45, 45, 60), .ForeColor = Color.White}

        AddHandler miDelete.Click, Sub(s, ev)
            Document.RemoveEntity(entity) : InvalidateScene()
            RaiseEvent DocumentChanged(Me, EventArgs.Empty) : End Sub
        AddHandler miEditProps.Click, Sub(s, ev)
            Using dlg As New EntityPropertiesDialog(entity, Document)
                If dlg.ShowDialog(FindForm()) = DialogResult.OK Then
                    InvalidateScene() : RaiseEvent DocumentChanged(Me, EventArgs.Empty) : End If : End Using : End Sub

        menu.Items.AddRange(New ToolStripItem() {miDelete, miSep, miEditProps})
        ReplaceContextMenu(menu)
        menu.Show(Me, screenPt)
        Return True
    End Function

    Private Sub ReplaceContextMenu(menu As ContextMenuStrip)
        If _contextMenu IsNot Nothing Then _contextMenu.Dispose()
        _contextMenu = menu
    End Sub

    ''' <summary>
    ''' Recursively replaces every nested block reference that has a definition with its exploded
    ''' parts. A reference without a definition is kept as it is.
    ''' </summary>
    Private Function DeepExplode(br As BlockReference) As List(Of EntityBase)
        If br.Definition Is Nothing Then Return New List(Of EntityBase)
        Dim nested = br.Definition.Explode(
                         br.InsertionPoint, br.ScaleX, br.ScaleY,
                         br.RotationDeg, br.Layer, br.InsertionZ, br.MirrorZ)
        Dim result As New List(Of EntityBase)
        For Each e In nested
            Dim nestedBr = TryCast(e, BlockReference)
            If nestedBr IsNot Nothing AndAlso nestedBr.Definition IsNot Nothing Then
                result.AddRange(DeepExplode(nestedBr))
            Else
                result.Add(e)
            End If
        Next
        Return result
    End Function

End Class
End Namespace
