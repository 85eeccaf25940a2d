Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports MiniCAD.Drawing
Imports MiniCAD.Entities

Namespace MiniCAD.Commands
''' <summary>
''' Comando di selezione.
'''
''' STATE DIAGRAM
'''   IDLE      -> click su entity -> seleziona l'entity (click singolo)
'''   DRAGGING  -> drag -> finestra o attraversamento (MouseDown / MouseMove / MouseUp)
'''   RIGHT_CLICK -> annulla il comando / fine selezione
'''
''' COMPORTAMENTO (come AutoCAD):
'''   • Click singolo  -> seleziona la singola entity
'''   • Drag da SX->DX -> selezione finestra (Window): solo se interamente
'''           contenute nel rettangolo vengono selezionate
'''   • Drag da DX->SX -> attraversamento (Crossing): selezionate tutte
'''           le entity che interseca col rettangolo
'''   • ESC            -> deseleziona tutto
'''   • DEL            -> avvia comando ERASE sulle entity selezionate
'''   • Hover          -> evidenzia l'entity sotto il mouse (prima di cliccare)
''' </summary>
Public Class SelectCommand
    Inherits CommandBase
    Implements IDisposable

    ' ── Pennelli di selezione (cached, mai allocati nel paint loop) ──

    Private ReadOnly _windowFill  As New SolidBrush(Color.FromArgb(30, 0, 120, 255))
    Private ReadOnly _windowPen   As New Pen(Color.DeepSkyBlue,   1.0F)
    Private ReadOnly _crossFill   As New SolidBrush(Color.FromArgb(30, 0, 200, 0))
    Private ReadOnly _crossPen    As New Pen(Color.LimeGreen,      1.0F) With {.DashStyle = DashStyle.Dash}

    ' ── State ────────────────────────────────────────────────────────

    Private _state         As Integer      ' 0=idle, 1=dragging
    Private _dragStart     As PointF
    Private _currentPt     As PointF
    Private _keepPrevious  As Boolean
    Private _SelectedEntities As List(Of EntityBase)
    Private _hoverEntity   As EntityBase

    ' ── Public API ───────────────────────────────────────────────────
    Public Sub Dispose() Implements System.IDisposable.Dispose
        _windowFill.Dispose() : _windowPen.Dispose()
        _crossFill.Dispose()  : _crossPen.Dispose()
    End Sub

    ''' <summary>
    ''' Passes the live selection list, not a copy. Raised on every left mouse-up that ends a drag
    ''' and on every ClearSelection, even when nothing changed.
    ''' </summary>
    Public Event SelectionChanged(sender As Object, selected As List(Of EntityBase))


    ''' <summary>
    ''' Every entity in this list has IsSelected set to True, and ClearSelection resets those flags.
    ''' A replacement list must keep the flags consistent.
    ''' </summary>
    Public Property SelectedEntities As List(Of EntityBase)
        Get
            Return _SelectedEntities
        End Get
        Set(value As List(Of EntityBase))
            _SelectedEntities = value
        End Set
    End Property

    Public ReadOnly Property HoverEntity As EntityBase
        Get
            Return _hoverEntity
        End Get
    End Property

    Public Sub New(canvas As DrawingCanvas)
        MyBase.New(canvas)
        _state = 0 : _keepPrevious = False
        SelectedEntities = New List(Of EntityBase)() : _hoverEntity = Nothing
    End Sub

    Public Overrides Sub Activate()
        ' Returns to idle but keeps the current selection.
        MyBase.Activate() : _state = 0
        SetPrompt("SELEZIONE: Cliccare un oggetto o trascinare una finestra")
    End Sub

    Public Overrides Sub Deactivate()
        ' Clears the hover so no entity stays highlighted after another command takes over.
        ClearHover() : MyBase.Deactivate()
    End Sub

    Private Sub ClearHover()
        If _hoverEntity IsNot Nothing Then _hoverEntity.IsHovered = False
        _hoverEntity = Nothing
    End Sub

    Private Sub SetHover(hit As EntityBase)
        ' Same entity as before: return without touching the flags on every mouse move.
        If hit Is _hoverEntity Then Return
        If _hoverEntity IsNot Nothing Then _hoverEntity.IsHovered = False
        _hoverEntity = hit
        If _hoverEntity IsNot Nothing Then _hoverEntity.IsHovered = True
    End Sub

    Public Sub ClearSelection()
        ' Flags are reset before the list is emptied. The event fires even if the selection was
        ' already empty.
        For Each ent In SelectedEntities : ent.IsSelected = False : Next
        SelectedEntities.Clear() : _canvas.Invalidate()
        RaiseEvent SelectionChanged(Me, SelectedEntities)
    End Sub

    ' ── Eventi Mouse ────────────────────────────────────────────────

    Public Overrides Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF)
        If e.Button = MouseButtons.Left Then
            ' The grip test must run before ClearSelection, because it needs the single selected
            ' entity still in the list.
            If TryStartGripExtend(worldPt) Then Return
            _dragStart = worldPt : _currentPt = worldPt : _state = 1 : ClearHover()
            If Not _keepPrevious Then ClearSelection()
        ElseIf e.Button = MouseButtons.Right Then
            Cancel()
        End If
    End Sub

    ' Se il click cade su un grip attivo dell'unica entity selezionata (linea o
    ' arco), avvia GripExtendCommand per quel grip e restituisce True. In caso
    ' contrario restituisce False e la selezione prosegue normale.
    Private Function TryStartGripExtend(worldPt As PointF) As Boolean
        If SelectedEntities.Count <> 1 Then Return False
        Dim ent = SelectedEntities(0)
        If TypeOf ent IsNot LineEntity AndAlso TypeOf ent IsNot ArcEntity Then Return False

        ' The grip radius is 7 px, larger than the 5 px pick tolerance. Both are converted to
        ' world units so they stay constant on screen at any zoom.
        Dim tolWorld = Viewport.ScreenLenToWorld(7.0)
        Dim bestIdx = -1 : Dim bestDist = Double.MaxValue
        For Each gp In ent.GetGripPoints()
            If gp.Kind <> GripKind.Vertex Then Continue For
            Dim d = Math.Sqrt((worldPt.X - gp.Position.X) ^ 2 + (worldPt.Y - gp.Position.Y) ^ 2)
            ' Only endpoint grips count. The strict "<" keeps the first grip when two are equally
            ' close.
            If d <= tolWorld AndAlso d < bestDist Then bestDist = d : bestIdx = gp.Index
        Next

        If bestIdx < 0 Then Return False
        ' Passes the grip's own Index, not its position in the loop.
        _canvas.ActivateCommand(New GripExtendCommand(_canvas, ent, bestIdx))
        Return True
    End Function

    Public Overrides Sub OnMouseMove(e As MouseEventArgs, worldPt As PointF)
        _currentPt = worldPt
        ' Hover is frozen while a drag rectangle is open.
        If _state <> 1 Then
            Dim tol = Viewport.ScreenLenToWorld(5.0)
            SetHover(FindHitEntity(worldPt, tol))
        End If
    End Sub

    Public Overrides Sub OnMouseUp(e As MouseEventArgs, worldPt As PointF)
        ' Ignores other buttons and any mouse-up without a matching left mouse-down in this
        ' command.
        If e.Button <> MouseButtons.Left OrElse _state <> 1 Then Return
        _state = 0
        Dim dx = Math.Abs(worldPt.X - _dragStart.X)
        Dim dy = Math.Abs(worldPt.Y - _dragStart.Y)
        Dim tolW = Viewport.ScreenLenToWorld(5.0)
        ' Both extents must be under 5 px to count as a click. A 3 px by 40 px drag is still a
        ' window or crossing selection.
        If dx < tolW AndAlso dy < tolW Then
            ' Drag minimo -> selezione singola
            PickNearest(worldPt, tolW)
        Else
            ' Drag reale -> selezione finestra/attraversamento
            WindowSelect(_dragStart, worldPt)
        End If
        _canvas.Invalidate()
        RaiseEvent SelectionChanged(Me, SelectedEntities)
    End Sub

    ' ── Hit-test ──────────────────────────────────────────────────

    ''' <summary>
    ''' Raccoglie tutti i candidati in tolleranza e restituisce quello con il BoundingBox più piccolo;
    ''' a parità di area vince il primo inserito (ordine di inserimento nel documento).
    ''' </summary>
    Private Function FindHitEntity(worldPt As PointF, tolerance As Double) As EntityBase
        ' Walls are ranked separately. Any other hit entity wins over every wall, whatever its
        ' size.
        Dim bestEnt  As EntityBase = Nothing
        Dim bestArea As Double = Double.MaxValue
        Dim bestWallEnt  As EntityBase = Nothing
        Dim bestWallArea As Double = Double.MaxValue

        ' AABB inflation per test rapido (coordinate mondo, mai in pixel).
        ' Il pre-filtro è solo conservativo: l'algoritmo analitico di ciascuna
        ' entity determina il risultato definitivo.
        Dim tolF = CSng(tolerance)

        For Each ent In Document.Entities
            If Not ent.IsVisible OrElse Not IsLayerVisible(ent.Layer) Then Continue For

            Dim bb As Nullable(Of RectangleF) = ent.GetBoundingBox()

            If bb.HasValue Then
                Dim inflated = bb.Value
                inflated.Inflate(tolF, tolF)
                If Not inflated.Contains(worldPt) Then Continue For
            End If

            If Not ent.HitTest(worldPt, tolerance) Then Continue For

            ' An entity without a bounding box skips the pre-filter, gets area 0 and so beats
            ' every boxed candidate in its group. Otherwise a 10×10 box (area 100) beats a 50×2
            ' box (area 100) only by coming first.
            Dim area As Double = If(bb.HasValue, CDbl(bb.Value.Width) * CDbl(bb.Value.Height), 0.0)

            If TypeOf ent Is WallEntity Then
                ' The strict "<" keeps the earlier entity in document order when areas are equal.
                If area < bestWallArea Then bestWallArea = area : bestWallEnt = ent
            Else
                If area < bestArea Then bestArea = area : bestEnt = ent
            End If
        Next

        ' Entity normale vince su wall; a parità vince il primo inserito
        Return If(bestEnt IsNot Nothing, bestEnt, bestWallEnt)
    End Function

    Private Sub PickNearest(worldPt As PointF, tolerance As Double)
        Dim ent = FindHitEntity(worldPt, tolerance)
        ' A click on an already selected entity neither adds it twice nor deselects it.
        If ent IsNot Nothing AndAlso Not ent.IsSelected Then
            ent.IsSelected = True : SelectedEntities.Add(ent)
        End If
    End Sub

    ' ── Selezione finestra / attraversamento ─────────────────────

    ''' <summary>
    ''' Selezione finestra (drag SX->DX) = Window selection:
    '''   Seleziona SOLO le entity interamente contenute nel rettangolo.
    ''' Selezione attraversamento (drag DX->SX) = Crossing selection:
    '''   Seleziona TUTTE le entity che intersecano il rettangolo.
    ''' </summary>
    Private Sub WindowSelect(p1 As PointF, p2 As PointF)
        ' Direction depends on X alone. A purely vertical drag (equal X) is treated as crossing.
        Dim isWindowMode As Boolean = (p2.X > p1.X)
        Dim x1 = Math.Min(p1.X, p2.X), y1 = Math.Min(p1.Y, p2.Y)
        Dim x2 = Math.Max(p1.X, p2.X), y2 = Math.Max(p1.Y, p2.Y)
        Dim selRect = New RectangleF(x1, y1, x2 - x1, y2 - y1)

        For Each ent In Document.Entities
            If Not ent.IsVisible OrElse Not IsLayerVisible(ent.Layer) Then Continue For

            Dim bb = ent.GetBoundingBox()
            ' Entities without a bounding box can never be picked by a window or crossing.
            If bb Is Nothing Then Continue For

            Dim qualifies As Boolean

            If isWindowMode Then
                ' Selezione finestra: bounding box ENTIRELY CONTAINED
                qualifies = selRect.Contains(bb.Value)
            Else
                ' Selezione attraversamento: bounding box INTERSECTS
                qualifies = selRect.IntersectsWith(bb.Value)
            End If

            If qualifies AndAlso Not ent.IsSelected Then
                ent.IsSelected = True : SelectedEntities.Add(ent)
            End If
        Next
    End Sub


    Private Function IsLayerVisible(layerName As String) As Boolean
        Dim layer As LayerInfo = Nothing
        ' A layer name missing from the document's layers is treated as visible.
        If Document.Layers.TryGetValue(layerName, layer) Then Return layer.IsVisible
        Return True
    End Function

    ' ── Tastiera ─────────────────────────────────────────────────

    Public Overrides Sub OnKeyDown(e As KeyEventArgs)
        If e.KeyCode = Keys.Escape Then ClearSelection()
        If e.KeyCode = Keys.Delete AndAlso SelectedEntities.Count > 0 Then
            ' EraseCommand receives this same list, not a copy. It empties the list, so the
            ' selection is empty once the erase finishes.
            _canvas.ActivateCommand(New EraseCommand(_canvas, SelectedEntities))
        End If
    End Sub

    ' ── Preview ───────────────────────────────────────────────────

    Public Overrides Sub DrawPreview(g As Graphics, vp As Viewport)
        If _state = 1 Then
            Dim sp = vp.WorldToScreen(_dragStart) : Dim cp = vp.WorldToScreen(_currentPt)
            Dim r = New RectangleF(Math.Min(sp.X, cp.X), Math.Min(sp.Y, cp.Y), Math.Abs(cp.X - sp.X), Math.Abs(cp.Y - sp.Y))
            ' Colours follow the same rule as WindowSelect: left-to-right is window (blue),
            ' otherwise crossing (dashed green).
            If cp.X > sp.X Then
                g.FillRectangle(_windowFill, r) : g.DrawRectangle(_windowPen, r.X, r.Y, r.Width, r.Height)
            Else
                g.FillRectangle(_crossFill, r)  : g.DrawRectangle(_crossPen,  r.X, r.Y, r.Width, r.Height)
            End If
        End If
    End Sub

End Class
End Namespace
