' Runs an interactive two-step command that places a door entity into a wall. In state 0 a left
' click hit-tests visible walls and, on a hit, remembers the wall and moves to state 1. In state 1
' mouse moves keep the cursor projected onto that wall's centerline, the preview draws a dashed
' door outline with swing arcs there, and F flips the hinge of a single-leaf door. The next left
' click opens a size dialog, builds a door aligned with the nearest centerline segment, puts it on
' the 2D wall layer and finishes. A right click steps back from state 1 to state 0, or cancels the
' command from state 0.
Imports System.Drawing.Drawing2D
Imports MiniCAD.Drawing
Imports MiniCAD.Entities
Imports MiniCAD.Localization

Namespace MiniCAD.Commands

    Public Class DrawDoorCommand
        Inherits CommandBase

        ''' <summary>
        ''' 0 means waiting for a wall pick and 1 means a wall is chosen and the door is being
        ''' positioned; every mouse, key and preview handler branches on this value.
        ''' </summary>
        Private _state As Integer = 0
        Private _doorType As DoorType
        ''' <summary>
        ''' Set only by a successful pick in state 0, and cleared by Activate and by the right-click
        ''' back-out; the state 1 code reads it.
        ''' </summary>
        Private _selectedWall As WallEntity = Nothing
        Private _currentPt As PointF
        ''' <summary>
        ''' Cursor projected onto the selected wall's centerline, refreshed on each mouse move in
        ''' state 1; the preview is drawn here, while the placing click computes its own projection.
        ''' </summary>
        Private _nearestPt As PointF
        Private _hingeOnLeft As Boolean = True
        ''' <summary>
        ''' Height and width are in document units and survive between placements, because Activate
        ''' does not reset them; the dialog is seeded with the last accepted values.
        ''' </summary>
        Private _doorHeight As Double = 2100
        Private _doorWidth As Double = 900

        Public Sub New(canvas As DrawingCanvas, doorType As DoorType)
            MyBase.New(canvas)
            _doorType = doorType
        End Sub

        Public Overrides Sub Activate()
            MyBase.Activate()
            ' Only the pick state and hinge side are reset here; the door size is kept.
            _state = 0
            _selectedWall = Nothing
            _hingeOnLeft = True
            SetPrompt(PromptState0())
        End Sub

        Private Function PromptState0() As String
            Dim typeName = If(_doorType = DoorType.SingleLeaf,
                              Loc.T("DrawDoorCommand_Type_SingleLeaf"), Loc.T("DrawDoorCommand_Type_DoubleLeaf"))
            Return Loc.T("DrawDoorCommand_Prompt_SelectWall", typeName)
        End Function

        Private Function PromptState1() As String
            Dim typeName = If(_doorType = DoorType.SingleLeaf,
                              Loc.T("DrawDoorCommand_Type_SingleLeaf"), Loc.T("DrawDoorCommand_Type_DoubleLeaf"))
            ' The flip hint appears only for single-leaf doors, because OnKeyDown ignores F for
            ' double-leaf ones.
            Dim flipHint = If(_doorType = DoorType.SingleLeaf, Loc.T("DrawDoorCommand_Prompt_FlipHinge"), "")
            Return Loc.T("DrawDoorCommand_Prompt_PlaceDoor", typeName, flipHint)
        End Function

        Public Overrides Sub OnMouseDown(e As System.Windows.Forms.MouseEventArgs, worldPt As PointF)
            _currentPt = worldPt

            ' A right click backs out in two levels: in state 1 it drops the chosen wall and shows
            ' the pick prompt again, and in state 0 it cancels the command.
            If e.Button = System.Windows.Forms.MouseButtons.Right Then
                If _state = 1 Then
                    _state = 0
                    _selectedWall = Nothing
                    SetPrompt(PromptState0())
                    _canvas.Invalidate()
                    Return
                End If
                Cancel()
                Return
            End If
            If e.Button <> System.Windows.Forms.MouseButtons.Left Then Return

            Select Case _state
                Case 0
                    ' Click to select wall
                    Dim wLen = _canvas.Viewport.ScreenLenToWorld(6)
                    ' The first visible wall in document order whose hit test passes is taken, and
                    ' the handler returns at once.
                    For Each ent In Document.Entities
                        Dim w = TryCast(ent, WallEntity)
                        If w IsNot Nothing AndAlso w.IsVisible AndAlso w.HitTest(worldPt, wLen) Then
                            _selectedWall = w
                            _nearestPt = ProjectOntoWall(w, worldPt)
                            _state = 1
                            SetPrompt(PromptState1())
                            _canvas.Invalidate()
                            Return
                        End If
                    Next

                    ' Reached only when no wall matched, so the state stays 0 and the normal
                    ' prompt is wrapped in a not-found message.
                    SetPrompt(Loc.T("DrawDoorCommand_Prompt_NoWallFound", PromptState0()))

                Case 1
                    ' The click point is projected again rather than taken from _nearestPt, so the
                    ' door lands where the user actually clicked.
                    Dim nearestPt = ProjectOntoWall(_selectedWall, worldPt)
                    Dim wallDir = GetWallDir(_selectedWall, nearestPt)

                    Dim parentForm = _canvas.FindForm()
                    ' The dialog receives the wall thickness, the current size and the document
                    ' units. Cancelling returns without creating a door and leaves the state at 1,
                    ' so the user can click again.
                    Using dlg As New DoorParamsDialog(_selectedWall.Width, _doorHeight, _doorWidth, Document.Units, parentForm)
                        If dlg.ShowDialog(parentForm) <> System.Windows.Forms.DialogResult.OK Then Return
                        _doorHeight = dlg.DoorHeight
                        _doorWidth = dlg.DoorWidth
                    End Using

                    ' The door takes the unit tangent from GetWallDir as its direction and the
                    ' wall width as its depth, so it lies along the wall segment.
                    Dim door As New DoorEntity(nearestPt, wallDir.X, wallDir.Y, _selectedWall.Width, _doorHeight, _doorWidth, _doorType, _hingeOnLeft)
                    Dim lay = AppSettings.WallLayer2D
                    ' The layer is created if it is missing before the door is assigned to it.
                    Document.EnsureLayer(lay)
                    door.Layer = lay
                    Document.AddEntity(door)
                    _canvas.Invalidate()

                    ' The command ends after a single door is placed.
                    Finish()
            End Select
        End Sub

        Public Overrides Sub OnMouseMove(e As System.Windows.Forms.MouseEventArgs, worldPt As PointF)
            _currentPt = worldPt
            If _state = 1 AndAlso _selectedWall IsNot Nothing Then
                _nearestPt = ProjectOntoWall(_selectedWall, worldPt)
            End If
            _canvas.Invalidate()
        End Sub

        Public Overrides Sub OnMouseUp(e As System.Windows.Forms.MouseEventArgs, worldPt As PointF)
        End Sub

        Public Overrides Sub OnKeyDown(e As System.Windows.Forms.KeyEventArgs)
            Select Case e.KeyCode
                Case System.Windows.Forms.Keys.Escape
                    Cancel()
                Case System.Windows.Forms.Keys.F
                    ' Flipping applies only while positioning a single-leaf door; the next repaint
                    ' shows the new hinge side.
                    If _state = 1 AndAlso _doorType = DoorType.SingleLeaf Then
                        _hingeOnLeft = Not _hingeOnLeft
                        _canvas.Invalidate()
                    End If
            End Select
        End Sub

        Public Overrides Sub DrawPreview(g As Graphics, vp As Viewport)
            Select Case _state
                Case 0
                    ' Uses the same tolerance and hit test as the click in state 0, and draws a
                    ' dotted 20-pixel circle at the cursor when it is over a wall that can be
                    ' picked.
                    Dim wLen = _canvas.Viewport.ScreenLenToWorld(6)
                    For Each ent In Document.Entities
                        Dim w = TryCast(ent, WallEntity)
                        If w IsNot Nothing AndAlso w.IsVisible AndAlso w.HitTest(_currentPt, wLen) Then
                            Dim sc = vp.WorldToScreen(_currentPt)
                            Using pen As New Pen(Color.Yellow, 1) With {.DashStyle = DashStyle.Dot}
                                g.DrawEllipse(pen, sc.X - 10, sc.Y - 10, 20, 20)
                            End Using
                            Exit For
                        End If
                    Next
                Case 1
                    If _selectedWall Is Nothing Then Return
                    Dim wallDir = GetWallDir(_selectedWall, _nearestPt)
                    ' Half the door width along the wall and half the wall thickness across it
                    ' give the opening rectangle.
                    Dim doorHW As Single = CSng(_doorWidth / 2), wallHW As Single = CSng(_selectedWall.Width / 2)
                    Using pen As New Pen(Color.Yellow, 1) With {.DashStyle = DashStyle.Dash}
                        DrawPreviewShape(g, vp, _nearestPt, wallDir, doorHW, wallHW, pen)
                    End Using
                    Dim sc = vp.WorldToScreen(_nearestPt)
                    Using pen As New Pen(Color.Yellow, 1)
                        ' A 10-pixel square marks the projected insertion point.
                        g.DrawRectangle(pen, CSng(sc.X - 5), CSng(sc.Y - 5), 10, 10)
                    End Using
            End Select

            Return
        End Sub

#Region "Preview Geometry"

        ''' <summary>Draw single-leaf or double-leaf door symbol for preview (4 segments, closed region)</summary>
        Private Sub DrawPreviewShape(g As Graphics, vp As Viewport, center As PointF, wallDir As PointF, hw As Single, hd As Single, pen As Pen)
            ' CalcCorners returns (-hw,hd), (-hw,-hd), (hw,hd), (hw,-hd), so the edges 0-1, 1-3,
            ' 3-2 and 2-0 trace the perimeter without crossing diagonals.
            Dim c = CalcCorners(center, wallDir, hw, hd)

            g.DrawLine(pen, vp.WorldToScreen(c(0)), vp.WorldToScreen(c(1)))
            g.DrawLine(pen, vp.WorldToScreen(c(1)), vp.WorldToScreen(c(3)))
            g.DrawLine(pen, vp.WorldToScreen(c(3)), vp.WorldToScreen(c(2)))
            g.DrawLine(pen, vp.WorldToScreen(c(2)), vp.WorldToScreen(c(0)))

            If _doorType = DoorType.SingleLeaf Then
                ' Single-leaf: single line + arc
                Dim doorW As Single = CSng(_doorWidth)
                ' The hinge sits at the left or right end of the opening on the +hd face. The leaf
                ' is drawn open at 45° or 135°, and its arc, with the full door width as radius,
                ' sweeps down to the wall face. For example, with hinge left, hw=450, hd=100 and
                ' width 900, the hinge is at local (-450,100), the handle is near (186.4,736.4),
                ' and the arc ends at (450,100), the far jamb.
                Dim edgeOffset As Single = If(_hingeOnLeft, -hw, hw)
                Dim startAngle As Double = If(_hingeOnLeft, 45, 135)
                Dim endAngle As Double = If(_hingeOnLeft, 0, 180)

                Dim hingeW = L2W(center, wallDir, edgeOffset, hd)
                Dim handleW = L2W(center, wallDir, edgeOffset + CSng(doorW * Math.Cos(startAngle * Math.PI / 180)), hd + CSng(doorW * Math.Sin(startAngle * Math.PI / 180)))
                g.DrawLine(pen, vp.WorldToScreen(hingeW), vp.WorldToScreen(handleW))

                Dim arcPts = CalcArc(center, wallDir, edgeOffset, hd, doorW, startAngle, endAngle)
                For j = 0 To arcPts.Length - 2
                    g.DrawLine(pen, vp.WorldToScreen(arcPts(j)), vp.WorldToScreen(arcPts(j + 1)))
                Next
            Else
                ' Double-leaf: two lines + two arcs
                Dim leafW As Single = CSng(_doorWidth / 2)

                ' Left threshold → left handle
                Dim lhW = L2W(center, wallDir, -hw, hd)
                Dim lhandleW = L2W(center, wallDir, -hw + CSng(leafW * Math.Cos(45 * Math.PI / 180)), hd + CSng(leafW * Math.Sin(45 * Math.PI / 180)))
                g.DrawLine(pen, vp.WorldToScreen(lhW), vp.WorldToScreen(lhandleW))

                ' Left open arc
                Dim arc1Pts = CalcArc(center, wallDir, -hw, hd, leafW, 45, 0)
                For j = 0 To arc1Pts.Length - 2
                    g.DrawLine(pen, vp.WorldToScreen(arc1Pts(j)), vp.WorldToScreen(arc1Pts(j + 1)))
                Next

                ' Right threshold → right handle
                Dim rhW = L2W(center, wallDir, hw, hd)
                Dim rhandleW = L2W(center, wallDir, hw + CSng(leafW * Math.Cos(135 * Math.PI / 180)), hd + CSng(leafW * Math.Sin(135 * Math.PI / 180)))
                g.DrawLine(pen, vp.WorldToScreen(rhW), vp.WorldToScreen(rhandleW))

                ' Right open arc
                Dim arc2Pts = CalcArc(center, wallDir, hw, hd, leafW, 135, 180)
                For j = 0 To arc2Pts.Length - 2
                    g.DrawLine(pen, vp.WorldToScreen(arc2Pts(j)), vp.WorldToScreen(arc2Pts(j + 1)))
                Next
            End If
        End Sub

        ''' <summary>Local coords → world coords</summary>
        Private Shared Function L2W(origin As PointF, wallDir As PointF, lx As Single, ly As Single) As PointF
            ' Local x runs along wallDir and local y along its left perpendicular (-dy,dx), which
            ' is a rotation that keeps lengths only when wallDir is a unit vector. For example,
            ' wallDir (0,1) with lx=10 and ly=5 gives origin + (-5,10).
            Return New PointF(origin.X + lx * wallDir.X + ly * (-wallDir.Y),
                              origin.Y + lx * wallDir.Y + ly * (wallDir.X))
        End Function

        ''' <summary>4 rectangle corners (world coords)</summary>
        Private Shared Function CalcCorners(center As PointF, wallDir As PointF, hw As Single, hd As Single) As PointF()
            Return {
                L2W(center, wallDir, -hw, hd),
                L2W(center, wallDir, -hw, -hd),
                L2W(center, wallDir, hw, hd),
                L2W(center, wallDir, hw, -hd)
            }
        End Function

        ''' <summary>Arc sampling (world coords)</summary>
        Private Shared Function CalcArc(center As PointF, wallDir As PointF,
                                        cx As Single, cy As Single, r As Single,
                                        startDeg As Double, endDeg As Double) As PointF()
            ' Takes 17 samples, giving 16 chords; endDeg may be smaller than startDeg, and then
            ' the sweep runs backwards.
            Dim pts(16) As PointF
            For i = 0 To 16
                Dim ang = (startDeg + (endDeg - startDeg) * i / 16) * Math.PI / 180
                pts(i) = L2W(center, wallDir, cx + CSng(r * Math.Cos(ang)), cy + CSng(r * Math.Sin(ang)))
            Next
            Return pts
        End Function

#End Region

#Region "Wall Geometry Helpers"

        ''' <summary>Project point onto wall centerline</summary>
        Private Shared Function ProjectOntoWall(wall As WallEntity, pt As PointF) As PointF
            Dim segs = wall.Centerline
            Dim cnt = segs.Count
            ' With no vertices the point is returned unchanged, and with one vertex that vertex is
            ' returned.
            If cnt < 2 Then Return If(cnt = 1, segs(0), pt)

            Dim minDist As Double = Double.MaxValue
            Dim minPt As PointF = pt

            For i = 0 To cnt - 2
                Dim seg = ProjectSeg(pt, segs(i), segs(i + 1))
                Dim d = DistPF(pt, seg)
                ' The strict less-than keeps the earliest segment when distances tie.
                If d < minDist Then minDist = d : minPt = seg
            Next

            ' A closed wall also tests the closing segment from the last vertex to the first.
            If wall.IsClosed Then
                Dim seg = ProjectSeg(pt, segs(cnt - 1), segs(0))
                If DistPF(pt, seg) < minDist Then minPt = seg
            End If

            Return minPt
        End Function

        ''' <summary>Estimate wall tangent direction at insertion point</summary>
        Private Shared Function GetWallDir(wall As WallEntity, insertPt As PointF) As PointF
            Dim segs = wall.Centerline
            Dim cnt = segs.Count
            ' A wall with fewer than two vertices has no tangent, so it falls back to the +X axis.
            If cnt < 2 Then Return New PointF(1, 0)

            ' Find nearest segment
            Dim minD As Double = Double.MaxValue
            Dim bestI = 0
            For i = 0 To cnt - 2
                Dim p = ProjectSeg(insertPt, segs(i), segs(i + 1))
                Dim d = DistPF(insertPt, p)
                If d < minD Then minD = d : bestI = i
            Next
            If wall.IsClosed Then
                Dim p = ProjectSeg(insertPt, segs(cnt - 1), segs(0))
                ' bestI = cnt-1 marks the closing segment, and the next step wraps its end point
                ' to segs(0).
                If DistPF(insertPt, p) < minD Then bestI = cnt - 1
            End If

            Dim a = segs(bestI)
            Dim b = If(bestI = cnt - 1, segs(0), segs(bestI + 1))
            Dim dx = b.X - a.X, dy = b.Y - a.Y
            Dim len = CSng(Math.Sqrt(dx * dx + dy * dy))
            ' A zero-length segment cannot be normalised, so it also falls back to +X.
            If len < 0.0001F Then Return New PointF(1, 0)
            Return New PointF(dx / len, dy / len)
        End Function

        ''' <summary>Project to line segment (clamped to [0,1])</summary>
        Private Shared Function ProjectSeg(pt As PointF, a As PointF, b As PointF) As PointF
            Dim dx As Double = b.X - a.X, dy As Double = b.Y - a.Y
            Dim lenSq = dx * dx + dy * dy
            ' When the endpoints coincide, a is returned to avoid dividing by zero.
            If lenSq < 1.0E-12 Then Return a
            ' t is the position of the projection along a→b. For example, a=(0,0), b=(10,0) and
            ' pt=(15,3) give t=1.5, which is clamped to 1 and returns (10,0).
            Dim t = ((pt.X - a.X) * dx + (pt.Y - a.Y) * dy) / lenSq
            t = Math.Max(0, Math.Min(1, t))
            Return New PointF(CSng(a.X + t * dx), CSng(a.Y + t * dy))
        End Function

        Private Shared Function DistPF(a As PointF, b As PointF) As Double
            Return Math.Sqrt((a.X - b.X) ^ 2 + (a.Y - b.Y) ^ 2)
        End Function

#End Region

    End Class

End Namespace
