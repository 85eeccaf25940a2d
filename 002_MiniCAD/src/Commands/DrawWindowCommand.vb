' Inserts a window into a wall in two clicks: the first left click picks a visible wall under the
' cursor, and the second places a WindowEntity at the cursor's projection onto that wall's
' centerline. _state selects which step the mouse handlers and DrawPreview serve. OnMouseMove
' keeps _currentPt and _nearestPt current so the preview follows the cursor. Sizes entered in the
' dialog stay in fields and become its defaults the next time it opens on this instance.
Imports MiniCAD.Entities
Imports MiniCAD.Drawing

Namespace MiniCAD.Commands
''' <summary>
''' Вставка оконного блока в стену.
''' </summary>
Public Class DrawWindowCommand
    Inherits CommandBase

    ''' <summary>
    ''' 0 means choosing a wall and 1 means placing the window on _selectedWall.
    ''' </summary>
    Private _state As Integer = 0
    Private _selectedWall As WallEntity = Nothing
    Private _currentPt As PointF
    ''' <summary>
    ''' Closest point on the selected wall's centerline to the cursor; it is recomputed only while
    ''' _state is 1.
    ''' </summary>
    Private _nearestPt As PointF

    ' Параметры окна
    Private _sillHeight As Double = 900.0   ' подоконник
    ''' <summary>
    ''' Defaults for the dialog, which overwrites them after each confirmed entry; Activate does not
    ''' reset them.
    ''' </summary>
    Private _windowHeight As Double = 1200.0
    Private _windowWidth As Double = 1000.0

    Public Sub New(canvas As DrawingCanvas)
        MyBase.New(canvas)
    End Sub

    ''' <summary>
    ''' Activate clears the step and the selected wall but leaves the window sizes as they are.
    ''' </summary>
    Public Overrides Sub Activate()
        MyBase.Activate()
        _state = 0
        _selectedWall = Nothing
        SetPrompt(Localization.Loc.T("DrawWindowCommand_Prompt_SelectWall"))
    End Sub

    Public Overrides Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF)
        _currentPt = worldPt
        ' A right click in step 1 goes back to wall selection; in step 0 it cancels the command.
        If e.Button = MouseButtons.Right Then
            If _state = 1 Then
                _state = 0
                _selectedWall = Nothing
                SetPrompt(Localization.Loc.T("DrawWindowCommand_Prompt_SelectWall"))
                _canvas.Invalidate()
            Else
                Cancel()
            End If
            Return
        End If

        If e.Button <> MouseButtons.Left Then Return

        Select Case _state
            Case 0  ' выбор стены
                ' Six screen pixels are converted to world units, so the hit zone stays the same
                ' size on screen at any zoom. DrawPreview uses the same value, so its highlight
                ' matches what a click would pick.
                Dim tolerance = _canvas.Viewport.ScreenLenToWorld(6)
                ' Entities are tested in document order, and the first visible wall that is hit
                ' wins.
                For Each ent In Document.Entities
                    Dim wall = TryCast(ent, WallEntity)
                    If wall IsNot Nothing AndAlso wall.IsVisible Then
                        If wall.HitTest(worldPt, tolerance) Then
                            _selectedWall = wall
                            _nearestPt = ProjectOntoWall(wall, worldPt)
                            _state = 1
                            SetPrompt(Localization.Loc.T("DrawWindowCommand_Prompt_PlaceWindow"))
                            _canvas.Invalidate()
                            Return
                        End If
                    End If
                Next
                ' No wall was hit, so the state stays 0 and only the prompt changes.
                SetPrompt(Localization.Loc.T("DrawWindowCommand_Prompt_NoWallFound"))

            Case 1  ' размещение
                Dim pt = ProjectOntoWall(_selectedWall, worldPt)
                ' The direction comes from the centerline segment nearest the projected point,
                ' which orients the window along that segment.
                Dim dir = GetWallDir(_selectedWall, pt)

                ' Диалог с параметрами окна
                Dim owner As Form = _canvas.FindForm()
                Using dlg As New WindowParamsDialog(_selectedWall.Width, _sillHeight, _windowHeight, _windowWidth, Document.Units, owner)
                    ' If the dialog is cancelled, the stored sizes are untouched and the command
                    ' stays in step 1, so another click reopens the dialog.
                    If dlg.ShowDialog(owner) <> System.Windows.Forms.DialogResult.OK Then Return
                    _sillHeight = dlg.SillHeight
                    _windowHeight = dlg.WindowHeight
                    _windowWidth = dlg.WindowWidth
                End Using

                ' The wall's width is passed along with the window sizes, so the window takes the
                ' wall's thickness.
                Dim win As New WindowEntity(pt, dir.X, dir.Y,
                                            _selectedWall.Width, _sillHeight,
                                            _windowHeight, _windowWidth)
                Dim wallLayer As String = AppSettings.WallLayer2D
                ' The layer is created first if it is absent, so the window is never left on a
                ' missing layer.
                Document.EnsureLayer(wallLayer)
                win.Layer = wallLayer
                Document.AddEntity(win)
                _canvas.Invalidate()
                Finish()
        End Select
    End Sub

    Public Overrides Sub OnMouseMove(e As MouseEventArgs, worldPt As PointF)
        _currentPt = worldPt
        If _state = 1 AndAlso _selectedWall IsNot Nothing Then
            _nearestPt = ProjectOntoWall(_selectedWall, worldPt)
        End If
        ' Repainting on every move keeps the preview under the cursor in both states.
        _canvas.Invalidate()
    End Sub

    Public Overrides Sub OnMouseUp(e As MouseEventArgs, worldPt As PointF)
    End Sub

    Public Overrides Sub OnKeyDown(e As KeyEventArgs)
        If e.KeyCode = Keys.Escape Then Cancel()
    End Sub

    Public Overrides Sub DrawPreview(g As Graphics, vp As Viewport)
        Select Case _state
            Case 0  ' выделяем стены под курсором
                Dim tolerance = _canvas.Viewport.ScreenLenToWorld(6)
                For Each ent In Document.Entities
                    Dim wall = TryCast(ent, WallEntity)
                    If wall IsNot Nothing AndAlso wall.IsVisible Then
                        ' The preview draws a dotted 20-pixel circle at the cursor for the first
                        ' wall hit, then stops searching.
                        If wall.HitTest(_currentPt, tolerance) Then
                            Dim sp = vp.WorldToScreen(_currentPt)
                            Using pen As New Pen(Color.Yellow, 1)
                                pen.DashStyle = Drawing2D.DashStyle.Dot
                                g.DrawEllipse(pen, sp.X - 10, sp.Y - 10, 20, 20)
                            End Using
                            Exit For
                        End If
                    End If
                Next

            Case 1  ' превью окна
                If _selectedWall Is Nothing Then Return
                Dim dir = GetWallDir(_selectedWall, _nearestPt)
                ' hw is half the window length along the wall, and wt is half the wall thickness
                ' along the normal (-dir.Y, dir.X). For dir (1,0), a window width of 1000 and a
                ' wall width of 200, the corners land at ±500 along and ±100 across the point.
                Dim hw As Single = CSng(_windowWidth / 2)
                Dim wt As Single = CSng(_selectedWall.Width / 2)
                Dim ax As Single = dir.X * hw
                Dim ay As Single = dir.Y * hw
                Dim nx As Single = -dir.Y * wt
                Dim ny As Single = dir.X * wt

                Dim outerStart As New PointF(_nearestPt.X + ax + nx, _nearestPt.Y + ay + ny)
                Dim outerEnd As New PointF(_nearestPt.X - ax + nx, _nearestPt.Y - ay + ny)
                Dim innerStart As New PointF(_nearestPt.X + ax - nx, _nearestPt.Y + ay - ny)
                Dim innerEnd As New PointF(_nearestPt.X - ax - nx, _nearestPt.Y - ay - ny)

                Dim sOS = vp.WorldToScreen(outerStart)
                Dim sOE = vp.WorldToScreen(outerEnd)
                Dim sIS = vp.WorldToScreen(innerStart)
                Dim sIE = vp.WorldToScreen(innerEnd)

                Using pen As New Pen(Color.SkyBlue, 1)
                    pen.DashStyle = Drawing2D.DashStyle.Dash
                    g.DrawLine(pen, sOS, sOE)   ' наружная грань
                    g.DrawLine(pen, sOE, sIE)
                    g.DrawLine(pen, sIE, sIS)   ' внутренняя грань
                    g.DrawLine(pen, sIS, sOS)
                    ' Two diagonals cross the outline to mark the opening.
                    g.DrawLine(pen, sOS, sIE)
                    g.DrawLine(pen, sOE, sIS)
                End Using

                Dim sc = vp.WorldToScreen(_nearestPt)
                Using pen As New Pen(Color.Yellow, 1)
                    g.DrawRectangle(pen, sc.X - 5, sc.Y - 5, 10, 10)
                End Using
        End Select
    End Sub

    ' --- вспомогательные ---
    Private Shared Function ProjectOntoWall(wall As WallEntity, pt As PointF) As PointF
        ' A centerline with one point returns that point, and an empty one returns pt unchanged.
        Dim cl = wall.Centerline
        If cl.Count < 2 Then Return If(cl.Count = 1, cl(0), pt)

        Dim best = pt
        Dim bestD As Double = Double.MaxValue
        For i As Integer = 0 To cl.Count - 2
            Dim proj = ProjectSeg(pt, cl(i), cl(i + 1))
            Dim d = DistPF(pt, proj)
            ' A strict comparison keeps the earlier segment on ties. A closed wall also tests the
            ' segment from the last vertex back to the first.
            If d < bestD Then bestD = d : best = proj
        Next
        If wall.IsClosed Then
            Dim proj = ProjectSeg(pt, cl(cl.Count - 1), cl(0))
            If DistPF(pt, proj) < bestD Then best = proj
        End If
        Return best
    End Function

    Private Shared Function GetWallDir(wall As WallEntity, insertPt As PointF) As PointF
        Dim cl = wall.Centerline
        ' Fewer than two points, or a zero-length segment, fall back to the +X direction.
        If cl.Count < 2 Then Return New PointF(1, 0)

        Dim bestD As Double = Double.MaxValue
        Dim bestIdx As Integer = 0
        For i As Integer = 0 To cl.Count - 2
            Dim proj = ProjectSeg(insertPt, cl(i), cl(i + 1))
            Dim d = DistPF(insertPt, proj)
            If d < bestD Then bestD = d : bestIdx = i
        Next
        If wall.IsClosed Then
            Dim proj = ProjectSeg(insertPt, cl(cl.Count - 1), cl(0))
            ' An index equal to Count-1 marks the closing segment, so pB below wraps around to
            ' cl(0).
            If DistPF(insertPt, proj) < bestD Then bestIdx = cl.Count - 1
        End If

        Dim pA = cl(bestIdx)
        Dim pB = If(bestIdx = cl.Count - 1, cl(0), cl(bestIdx + 1))
        Dim dx = pB.X - pA.X : Dim dy = pB.Y - pA.Y
        Dim len = CSng(Math.Sqrt(dx * dx + dy * dy))
        If len < 0.0001F Then Return New PointF(1, 0)
        ' The result is normalized to unit length, so the preview offsets scale only by hw and wt.
        Return New PointF(dx / len, dy / len)
    End Function

    Private Shared Function ProjectSeg(pt As PointF, a As PointF, b As PointF) As PointF
        Dim dx = CDbl(b.X - a.X) : Dim dy = CDbl(b.Y - a.Y)
        Dim lenSq = dx * dx + dy * dy
        ' A segment of near-zero length has no direction, so its start point is returned.
        If lenSq < 0.000000000001 Then Return a
        ' t is the projection of pt onto line ab, measured in units of the segment length. For
        ' a=(0,0), b=(10,0) and pt=(15,3), t=150/100=1.5, which is clamped to 1 and gives (10,0).
        Dim t = ((CDbl(pt.X) - a.X) * dx + (CDbl(pt.Y) - a.Y) * dy) / lenSq
        t = Math.Max(0, Math.Min(1, t))
        Return New PointF(CSng(a.X + t * dx), CSng(a.Y + t * dy))
    End Function

    Private Shared Function DistPF(a As PointF, b As PointF) As Double
        ' This is the plain Euclidean distance, used only to compare candidate projections.
        Return Math.Sqrt(Math.Pow(a.X - b.X, 2) + Math.Pow(a.Y - b.Y, 2))
    End Function
End Class
End Namespace
