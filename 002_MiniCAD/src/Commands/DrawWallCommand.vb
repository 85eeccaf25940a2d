' Draws walls as a polyline of clicked points with a width and a height. It produces one 3D wall
' entity plus 2D outline polylines, on two layers taken from the application settings. Clicks add
' angle-snapped points; right-click, Enter or Space finishes, C closes the loop, W changes the
' width and Esc cancels. The clicked points may trace the centreline or one face of the wall,
' chosen in a dialog on each activation, and ResolveCenterline turns them into a centreline before
' entities are built. FinishWall asks for the height, remembers it for the next use and reports it
' through the optional callback.
Imports System.Drawing
Imports System.Windows.Forms
Imports MiniCAD.Entities
Imports MiniCAD.Drawing
Imports MiniCAD.Localization

Namespace MiniCAD.Commands

    ''' <summary>
    ''' Comando per disegnare un muro 3D.
    ''' - Layer muri 3D: polilinea centro + estrusione muro 3D
    ''' - Layer muri 2D: polilinee esterne e interne dei bordi (come geometria 2D normale)
    ''' Click sx = aggiungi punto, click dx = termina, ESC = annulla.
    ''' </summary>
    Public Class DrawWallCommand
        Inherits CommandBase

        ''' <summary>
        ''' 0 before the first point; 1 while points are being collected.
        ''' </summary>
        Private _state As Integer = 0
        Private _points As New List(Of PointF)
        Private _currentPt As PointF
        ''' <summary>
        ''' Kept in internal millimetres and converted to the document's units only for prompts and
        ''' input.
        ''' </summary>
        Private _wallWidth As Double = 300.0 ' mm (internal units)
        Private _isClosed As Boolean = False
        Private _defaultZHeight As Double
        ''' <summary>
        ''' Receives each confirmed height so the owner can store it; it may be Nothing.
        ''' </summary>
        Private _onHeightUsed As Action(Of Double)
        ' Riferimento geometrico: come tracciare la polilinea del muro
        Private _reference As WallReferenceLine = WallReferenceLine.Centerline

        Public Sub New(canvas As Drawing.DrawingCanvas,
                        Optional defaultZHeight As Double = 2700.0,
                        Optional onHeightUsed As Action(Of Double) = Nothing)
            MyBase.New(canvas)
            _defaultZHeight = defaultZHeight
            _onHeightUsed = onHeightUsed
        End Sub

        Public Overrides Sub Activate()
            MyBase.Activate()
            _state = 0
            _points.Clear()
            _isClosed = False
            ' Ad ogni attivazione proponi il dialog per scegliere il riferimento
            Using dlg As New WallReferenceDialog(_reference)
                ' Cancelling this dialog keeps the previous reference rather than aborting the
                ' command.
                If dlg.ShowDialog(_canvas.FindForm()) = System.Windows.Forms.DialogResult.OK Then
                    _reference = dlg.SelectedReference
                End If
            End Using
            UpdatePrompt()
        End Sub

        ''' <summary>
        ''' Converte i punti raw (riferimento scelto) nel vero centrale del muro.
        ''' </summary>
        Private Function ResolveCenterline(pts As List(Of PointF), hw As Single,
                                            closed As Boolean) As List(Of PointF)
            ' Here the input list itself is returned, not a copy.
            If _reference = WallReferenceLine.Centerline OrElse pts.Count = 0 Then
                Return pts
            End If

            ' Calcola le due polilinee offset e scegli quella richiesta
            Dim left() As PointF = Nothing, right() As PointF = Nothing
            ' The raw points are offset by half the width to both sides, and one side's polyline
            ' becomes the centreline, so a traced face ends up half a wall thickness away.
            If closed Then
                WallEntity.ComputeClosedOffsetPolylines(pts, hw, left, right)
            Else
                WallEntity.ComputeOffsetPolylines(pts, hw, left, right)
            End If

            ' Determina quale polilinea è "interna"
            Dim isLeftInterior As Boolean
            If closed Then
                ' Polygon interior = area assoluta maggiore
                Dim hasPos = Math.Abs(SignedArea(left)) >= Math.Abs(SignedArea(right))
                isLeftInterior = hasPos
            Else
                ' For open walls the right-hand offset is always treated as interior.
                isLeftInterior = False
            End If

            Dim interior() As PointF = If(isLeftInterior, left, right)
            Dim exterior() As PointF = If(isLeftInterior, right, left)

            ' An Exterior reference takes the opposite polyline from Interior.
            Dim chosen() As PointF =
                If(_reference = WallReferenceLine.Interior, interior, exterior)

            Return New List(Of PointF)(chosen)
        End Function

        ''' <summary>
        ''' Applies the shoelace formula, wrapping back to the first point. The unit square
        ''' (0,0),(1,0),(1,1),(0,1) gives 1, the same square in reverse order gives -1, and an empty
        ''' array gives 0.
        ''' </summary>
        Private Shared Function SignedArea(pts() As PointF) As Double
            Dim sum As Double = 0
            Dim n = pts.Length
            For i As Integer = 0 To n - 1
                Dim p1 = pts(i) : Dim p2 = pts(CInt((i + 1) Mod n))
                sum += CDbl(p1.X) * CDbl(p2.Y) - CDbl(p2.X) * CDbl(p1.Y)
            Next
            Return sum / 2
        End Function

        Private Sub UpdatePrompt()
            Dim w = UnitsSystem.FromInternalMm(_wallWidth, Document.Units)
            Dim s = UnitsSystem.UnitSymbol(Document.Units)
            If _state = 0 Then
                SetPrompt(Loc.T("DrawWallCommand_Prompt_FirstPoint", w, s))
            Else
                ' The close hint appears only once three points exist, matching the rule for the C
                ' key.
                If _points.Count >= 3 Then
                    SetPrompt(Loc.T("DrawWallCommand_Prompt_NextPointClose", w, s))
                Else
                    SetPrompt(Loc.T("DrawWallCommand_Prompt_NextPoint", w, s))
                End If
            End If
        End Sub

        Public Overrides Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF)
            If e.Button = MouseButtons.Left Then
                If _points.Count > 0 Then
                    ' Snapping against the last fixed point before storing keeps the stored point
                    ' identical to what the preview showed.
                    worldPt = ApplyAngleSnap(_points(_points.Count - 1), worldPt)
                End If
                _points.Add(worldPt)
                _currentPt = worldPt
                _state = 1
                UpdatePrompt()
                _canvas.Invalidate()

            ElseIf e.Button = MouseButtons.Right Then
                If _state = 1 AndAlso _points.Count >= 2 Then
                    FinishWall()
                ElseIf _state = 1 AndAlso _points.Count = 1 Then
                    _points.Clear()
                    _state = 0
                    UpdatePrompt()
                    _canvas.Invalidate()
                Else
                    Cancel()
                End If
            End If
        End Sub

        Public Overrides Sub OnMouseMove(e As MouseEventArgs, worldPt As PointF)
            ' Applica snap angolare rispetto all'ultimo punto fissato
            If _points.Count > 0 Then
                worldPt = ApplyAngleSnap(_points(_points.Count - 1), worldPt)
            End If
            _currentPt = worldPt
            If _state = 1 Then _canvas.Invalidate()
        End Sub

        Public Overrides Sub OnMouseUp(e As MouseEventArgs, worldPt As PointF)
        End Sub

        Public Overrides Sub OnKeyDown(e As KeyEventArgs)
            Select Case e.KeyCode
                Case Keys.Escape
                    Cancel()
                Case Keys.Enter, Keys.Space
                    If _state = 1 AndAlso _points.Count >= 2 Then FinishWall()
                Case Keys.C
                    If _state = 1 AndAlso _points.Count >= 3 Then CloseWall()
                Case Keys.W
                    AskWidth()
            End Select
        End Sub

        Private Sub AskWidth()
            Dim sym = UnitsSystem.UnitSymbol(Document.Units)
            Dim current = UnitsSystem.FromInternalMm(_wallWidth, Document.Units)
            Dim result = InputBox(
                Loc.T("DrawWallCommand_Input_WidthPrompt", sym),
                Loc.T("DrawWallCommand_Input_WidthTitle"), current.ToString("F2"))
            Dim v As Double
            ' Commas become dots and parsing uses the invariant culture, so "250,5" and "250.5"
            ' both read as 250.5. An empty reply from a cancelled input box fails to parse and
            ' leaves the width unchanged.
            If Double.TryParse(result.Replace(",", "."),
                Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, v) AndAlso v > 0 Then
                _wallWidth = UnitsSystem.ToInternalMm(v, Document.Units)
                UpdatePrompt()
            End If
        End Sub

        Private Sub CloseWall()
            ' Imposta il flag di chiusura e termina il muro
            _isClosed = True
            FinishWall()
        End Sub

        Private Sub FinishWall()
            ' Chiedi quota Z prima di finalizzare
            Dim parentForm = _canvas.FindForm()
            Dim zHeight = _defaultZHeight
            Using dlg As New WallZHeightDialog(zHeight, Document.Units, parentForm)
                ' Cancelling the height dialog clears the closed flag and cancels the command, so
                ' no entity is added.
                If dlg.ShowDialog(parentForm) <> DialogResult.OK Then
                    ' Annullato
                    _isClosed = False
                    Cancel()
                    Return
                End If
                zHeight = dlg.ZHeight
            End Using

            ' Salva per riutilizzo nella prossima sessione
            _defaultZHeight = zHeight
            ' The callback fires before any entity is added.
            _onHeightUsed?.Invoke(zHeight)

            Dim layer3D = Drawing.AppSettings.WallLayer3D
            Dim layer2D = Drawing.AppSettings.WallLayer2D

            ' Both layers are ensured before any entity is assigned to them.
            Document.EnsureLayer(layer3D)
            Document.EnsureLayer(layer2D)

            Dim halfWidth As Single = CSng(_wallWidth / 2)

            ' Converti punti raw → centerline in base a _reference
            Dim centerPts = ResolveCenterline(_points, halfWidth, _isClosed)

            ' --- Muro 3D ---
            Dim wall3d As New WallEntity(centerPts, _wallWidth, zHeight, _isClosed)
            wall3d.Layer = layer3D : wall3d.EntityColor = Document.CurrentColor
            Document.AddEntity(wall3d)

            ' --- Polilinee bordi (layer muri 2D) ---
            Dim outer As PointF() = Nothing, inner As PointF() = Nothing

            ' A closed wall yields two separate closed outlines, while an open wall yields a
            ' single closed outline.
            If _isClosed Then
                WallEntity.ComputeClosedOffsetPolylines(centerPts, halfWidth, outer, inner)
                Dim polyOuter As New PolylineEntity(outer, True)
                polyOuter.Layer = layer2D : polyOuter.EntityColor = Document.CurrentColor
                Document.AddEntity(polyOuter)
                Dim polyInner As New PolylineEntity(inner, True)
                polyInner.Layer = layer2D : polyInner.EntityColor = Document.CurrentColor
                Document.AddEntity(polyInner)
            Else
                WallEntity.ComputeOffsetPolylines(centerPts, halfWidth, outer, inner)
                ' Ricostruisci il poligono: outer → reversed inner
                Dim poly As New List(Of PointF)(outer)
                ' The inner side is appended in reverse, so the outline runs along one side and
                ' back along the other: outer A1,A2,A3 and inner B1,B2,B3 give A1,A2,A3,B3,B2,B1.
                For i As Integer = inner.Length - 1 To 0 Step -1
                    poly.Add(inner(i))
                Next
                Dim polyWall As New PolylineEntity(poly, True)
                polyWall.Layer = layer2D : polyWall.EntityColor = Document.CurrentColor
                Document.AddEntity(polyWall)
            End If

            _canvas.Invalidate()
            Finish()
        End Sub

        Public Overrides Sub DrawPreview(g As Graphics, vp As Viewport)
            If _state = 0 OrElse _points.Count = 0 Then Return

            ' Punti raw inclusa la posizione corrente
            Dim rawPts As New List(Of PointF)(_points)
            ' The cursor is appended only when it differs from the last point, so no zero-length
            ' final segment is offset.
            If _currentPt <> _points(_points.Count - 1) Then rawPts.Add(_currentPt)
            If rawPts.Count < 2 Then Return

            Dim halfWidth As Single = CSng(_wallWidth / 2)

            ' Preview: mostra l'offset dalla posizione corrente dell'utente
            Dim prevCenter = ResolveCenterline(rawPts, halfWidth, False)
            Dim pLeft() As PointF = Nothing, pRight() As PointF = Nothing
            ' The preview always offsets the path as open, even once three points exist, so the
            ' joint a closed wall would get is not shown.
            WallEntity.ComputeOffsetPolylines(prevCenter, halfWidth, pLeft, pRight)

            Dim n = pLeft.Length
            ' Preview: converti world→screen per percorso (g è già in coords schermo)
            Dim sLeft(n - 1) As PointF
            Dim sRight(n - 1) As PointF
            For i As Integer = 0 To n - 1
                sLeft(i) = vp.WorldToScreen(pLeft(i))
                sRight(i) = vp.WorldToScreen(pRight(i))
            Next

            Using pen As New Pen(Color.Yellow, 1) With {.DashStyle = Drawing2D.DashStyle.Dash}
                If n >= 2 Then g.DrawLines(pen, sLeft)
                If n >= 2 Then g.DrawLines(pen, sRight)
                ' End caps join the two sides at the first and last points.
                g.DrawLine(pen, sLeft(0), sRight(0))
                g.DrawLine(pen, sLeft(n - 1), sRight(n - 1))
                ' With three fixed points, the threshold at which C can close the wall, dotted
                ' lines hint at the closing segment back to the start.
                If _points.Count >= 3 Then
                    Dim startL = vp.WorldToScreen(pLeft(0))
                    Dim startR = vp.WorldToScreen(pRight(0))
                    Using penHint As New Pen(Color.FromArgb(100, Color.Yellow), 1) With {.DashStyle = Drawing2D.DashStyle.Dot}
                        g.DrawLine(penHint, sLeft(n - 1), startL)
                        g.DrawLine(penHint, sRight(n - 1), startR)
                    End Using
                End If
            End Using
        End Sub
    End Class

End Namespace
