' Shows one FavSymbol as a movable, resizable control placed on a grid described by a FavLayout.
' Its bounds come from the layout's SymbolBounds, shifted by the parent's scroll offset, and are
' recomputed whenever the symbol's row, rows or column change. A left press starts a move, or a
' resize when it lands on the bottom edge of a rectangle. Mouse moves snap the symbol to the grid,
' and the release raises SymbolChanged only if something changed. The layout stays frozen in a
' snapshot taken at the press until the release.
Namespace MiniCAD.Forms
    Friend Class FavSymbolControl
        Inherits Control

        Public ReadOnly Property Symbol As FavSymbol
        Public Event SymbolChanged As EventHandler
        Public Event MenuRequested As EventHandler(Of MouseEventArgs)
        Public Event DragStarted As EventHandler
        Public Event DragMoved As EventHandler
        Public Const Thickness As Integer = 2

        Private ReadOnly _layoutProvider As Func(Of FavLayout)
        Private _dragLayout As FavLayout
        Private _dragging As Boolean
        Private _resizing As Boolean
        Private _grabY As Integer
        Private _startRow As Integer
        Private _startRows As Integer
        Private _startCol As Integer
        Private _hover As Boolean

        Public Sub New(symbol As FavSymbol, layoutProvider As Func(Of FavLayout))
            Me.Symbol = symbol
            _layoutProvider = layoutProvider
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint _
                     Or ControlStyles.ResizeRedraw Or ControlStyles.OptimizedDoubleBuffer, True)
            Cursor = Cursors.SizeAll
            UpdateBoundsFromSymbol()
        End Sub

        ''' <summary>
        ''' While a gesture runs, this uses the snapshot taken at mouse down, so the grid under the
        ''' cursor does not shift. Otherwise it asks the provider each time.
        ''' </summary>
        Private ReadOnly Property Layout As FavLayout
            Get
                Return If(_dragLayout, _layoutProvider())
            End Get
        End Property

        Public Sub UpdateBoundsFromSymbol()
            Dim b = Layout.SymbolBounds(Symbol)
            Dim sc = TryCast(Parent, ScrollableControl)
            ' AutoScrollPosition.Y is zero or negative, so when the parent is scrolled the control
            ' moves up by the scrolled amount.
            If sc IsNot Nothing Then b.Offset(0, sc.AutoScrollPosition.Y)
            Bounds = b
            UpdateRegion()
            Invalidate()
        End Sub

        Protected Overrides Sub OnParentChanged(e As EventArgs)
            MyBase.OnParentChanged(e)
            UpdateBoundsFromSymbol()
        End Sub

        ''' <summary>
        ''' A Rectangle symbol is cut down to a frame Thickness pixels wide, so its inside neither
        ''' paints nor takes mouse input. A control 4 pixels or smaller in either direction keeps a
        ''' full rectangle. The old region is disposed only after the new one is set.
        ''' </summary>
        Private Sub UpdateRegion()
            Dim old = Region
            If Symbol.Kind = FavSymbolKind.Rectangle AndAlso Width > 4 AndAlso Height > 4 Then
                Dim r As New Region(New Rectangle(0, 0, Width, Height))
                r.Exclude(New Rectangle(Thickness, Thickness, Width - 2 * Thickness, Height - 2 * Thickness))
                Region = r
            Else
                Region = Nothing
            End If
            If old IsNot Nothing Then old.Dispose()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim c = Symbol.Color
            If _hover OrElse _dragging OrElse _resizing Then c = ControlPaint.Light(c, 0.4F)
            Using b As New SolidBrush(c)
                e.Graphics.FillRectangle(b, ClientRectangle)
            End Using
        End Sub

        ''' <summary>
        ''' With Height 40 and Thickness 2, rows 37 to 39 count as the edge.
        ''' </summary>
        Private Function IsOnBottomEdge(p As Point) As Boolean
            Return Symbol.Kind = FavSymbolKind.Rectangle AndAlso p.Y >= Height - Thickness - 1
        End Function

        Protected Overrides Sub OnMouseEnter(e As EventArgs)
            MyBase.OnMouseEnter(e)
            _hover = True
            Invalidate()
        End Sub

        Protected Overrides Sub OnMouseLeave(e As EventArgs)
            MyBase.OnMouseLeave(e)
            _hover = False
            Invalidate()
        End Sub

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            If e.Button = MouseButtons.Left Then
                _dragLayout = _layoutProvider()
                _grabY = e.Y
                _startRow = Symbol.Row
                _startRows = Symbol.Rows
                _startCol = Symbol.Col
                _resizing = IsOnBottomEdge(e.Location)
                _dragging = Not _resizing
                ' Capturing the mouse keeps move events arriving after the cursor leaves this
                ' small control.
                Capture = True
                Invalidate()
                If _dragging Then RaiseEvent DragStarted(Me, EventArgs.Empty)
            End If
        End Sub

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            If Not _dragging AndAlso Not _resizing Then
                Cursor = If(IsOnBottomEdge(e.Location), Cursors.SizeNS, Cursors.SizeAll)
                Return
            End If
            Dim p = Parent
            If p Is Nothing Then Return
            Dim scrollY = 0
            Dim sc = TryCast(p, ScrollableControl)
            If sc IsNot Nothing Then scrollY = sc.AutoScrollPosition.Y
            ' Takes the screen cursor position in parent coordinates; subtracting scrollY below
            ' turns it into unscrolled layout coordinates.
            Dim m = p.PointToClient(MousePosition)
            Dim l = Layout
            If _resizing Then
                Dim lastRow = l.NearestRow(Function(r) l.FrameBottom(r), m.Y - scrollY)
                ' Rows covers Row through the row whose frame bottom is nearest the cursor, with a
                ' minimum of one. Row 3 with a last row of 5 gives 3 rows, and a last row of 2
                ' gives 1.
                Symbol.Rows = Math.Max(1, lastRow - Symbol.Row + 1)
            Else
                ' Subtracting _grabY matches the control's top, not the cursor, against frame
                ' tops, so the grabbed point stays under the cursor. Only one-column symbols
                ' follow the cursor across columns.
                Symbol.Row = l.NearestRow(Function(r) l.FrameTop(r), m.Y - scrollY - _grabY)
                If Symbol.Cols = 1 Then Symbol.Col = l.NearestCol(m.X)
            End If
            UpdateBoundsFromSymbol()
            If _dragging Then RaiseEvent DragMoved(Me, EventArgs.Empty)
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            MyBase.OnMouseUp(e)
            If e.Button = MouseButtons.Right Then
                RaiseEvent MenuRequested(Me, e)
            ElseIf _dragging OrElse _resizing Then
                ' Compares against the values saved at mouse down, so a drag that returns to its
                ' start raises no SymbolChanged.
                Dim changed = Symbol.Row <> _startRow OrElse Symbol.Rows <> _startRows _
                              OrElse Symbol.Col <> _startCol
                _dragging = False
                _resizing = False
                _dragLayout = Nothing
                Capture = False
                Invalidate()
                If changed Then RaiseEvent SymbolChanged(Me, EventArgs.Empty)
            End If
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                Dim old = Region
                Region = Nothing
                If old IsNot Nothing Then old.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub
    End Class
End Namespace
