Imports System.Drawing
Imports MiniCAD.Drawing

Namespace MiniCAD.Entities

    Public MustInherit Class EntityBase
        Public Property Handle As String = ""
        Public Property Layer As String = "0"
        Public Property EntityColor As Color = Color.White
        Public Property LineType As String = "CONTINUOUS"
        Public Property LineWeight As Double = 0.25
        Public Property IsSelected As Boolean = False
        Public Property IsHovered As Boolean = False
        Public Property IsVisible As Boolean = True
        Public Property IsOnLockedLayer As Boolean = False

        ' ── Material appearance overrides ──
        ''' <summary>개별 객체 material override 색. Color.Empty(=0)이면 속성 팔레트 색 사용.</summary>
        Public Property MaterialColor As Color = Color.Empty
        ''' <summary>재질(외관) 편집 지원 여부. 기본은 True.</summary>
        Public Overridable ReadOnly Property SupportsAppearanceEdit As Boolean
            Get
                Return True
            End Get
        End Property
        Public Property MaterialSpecular As Double = 0.0
        Public Property MaterialShininess As Double = 24.0

        ''' <summary>엔티티의 스냅 포인트 목록을 반환. 확장 시 오버라이드.</summary>
        Public Overridable Function GetOsnapPoints() As List(Of OsnapPoint)
            Return New List(Of OsnapPoint)()
        End Function

        ''' <summary>엔티티의 Z 좌표 범위 반환 (평면전개 3D 시 사용). 2D 엔티티는 Nothing 반환.</summary>
        Public Overridable Function GetZRange() As (zMin As Double, zMax As Double)?
            Return Nothing
        End Function

        ''' <summary>현재 마우스 위치에서 가장 가까운 곡선 위 점 반환. NEAR 스냅 계산용.
        ''' 기본 구현은 Nothing — 곡선 엔티티(LineEntity/PolylineEntity/BulgeArcEntity 등)에서 오버라이드.
        ''' 반환이 Nothing 이면 NEAR 스냅 미동작.</summary>
        Public Overridable Function GetNearestPoint(worldPt As PointF) As PointF?
            ' Nothing disables NEAR snapping for this entity.
            Return Nothing
        End Function

        ''' <summary>스냅 계산용 곡선 목록. 기본은 빈 리스트 반환.</summary>
        Public Overridable Function GetOsnapCurves() As List(Of OsnapCurve)
            Return New List(Of OsnapCurve)()
        End Function

        ''' <summary>벡터 연산 — 이동.</summary>
        Public Overridable Sub Move(dx As Double, dy As Double)
        End Sub
        ''' <summary>벡터 연산 — 회전.</summary>
        Public Overridable Sub Rotate(pivot As PointF, angleDeg As Double)
        End Sub
        ''' <summary>벡터 연산 — 스케일.</summary>
        Public Overridable Sub Scale(pivot As PointF, factor As Double)
        End Sub
        ''' <summary>벡터 연산 — 대칭 ((lineA,lineB) 직선 기준).</summary>
        Public Overridable Sub Mirror(lineA As PointF, lineB As PointF)
        End Sub

#Region "Vector point helpers"
        Protected Shared Function ScalePoint(p As PointF, pivot As PointF, factor As Double) As PointF
            ' Each coordinate is scaled away from the pivot. With pivot (0,0) and factor 2, (1,3)
            ' becomes (2,6). Factor 0 collapses onto the pivot, and a negative factor flips
            ' through it.
            Return New PointF(CSng(pivot.X + (p.X - pivot.X) * factor), CSng(pivot.Y + (p.Y - pivot.Y) * factor))
        End Function

        Protected Shared Function MirrorPoint(p As PointF, lineA As PointF, lineB As PointF) As PointF
            Dim dx As Double = lineB.X - lineA.X, dy As Double = lineB.Y - lineA.Y
            Dim lsq = dx * dx + dy * dy
            ' A mirror line whose two points coincide has no direction, so the point is returned
            ' unchanged.
            If lsq < 0.000000000001 Then Return p
            ' t is the projection parameter of p on the mirror line, and (fx, fy) is the foot of
            ' the perpendicular. The reflection is 2*foot - p. Mirroring (3, 2) about (0,0)-(1,0)
            ' gives t = 3, foot (3, 0) and result (3, -2).
            Dim t = ((p.X - lineA.X) * dx + (p.Y - lineA.Y) * dy) / lsq
            Dim fx = lineA.X + t * dx, fy = lineA.Y + t * dy
            Return New PointF(CSng(2 * fx - p.X), CSng(2 * fy - p.Y))
        End Function
#End Region

#Region "Grip points"
        ''' <summary>그립 목록 — 선택된 엔드티의 수정점 표시.
        ''' 기본은 빈 리스트 (그립 없음). 타입별로 override 하여 반환.</summary>
        Public Overridable Function GetGripPoints() As List(Of GripPoint)
            Return New List(Of GripPoint)()
        End Function

        ''' <summary>그립 드래그 완료 후 엔드티 속성 갱신. override 로 타입별 처리.</summary>
        ''' <param name="grip">수정 대상 그립</param>
        ''' <param name="newPt">새 위치 (World 좌표)</param>
        Public Overridable Sub ApplyGripEdit(grip As GripPoint, newPt As PointF)
        End Sub
#End Region

#Region "Rotation helpers"
        ''' <summary>점을 pivot 기준 angleDeg 만큼 회전.</summary>
        Protected Shared Function RotatePoint(p As PointF, pivot As PointF, angleDeg As Double) As PointF
            Dim rad = angleDeg * Math.PI / 180.0
            Dim cos = Math.Cos(rad), sin = Math.Sin(rad)
            Dim dx As Double = p.X - pivot.X, dy As Double = p.Y - pivot.Y
            ' This is a counter-clockwise rotation in Y-up coordinates. Rotating (1,0) by 90°
            ' about the origin gives about (0,1), since cos is not exactly zero.
            Return New PointF(CSng(pivot.X + dx * cos - dy * sin), CSng(pivot.Y + dx * sin + dy * cos))
        End Function

        ''' <summary>벡터(vx,vy)를 angleDeg 만큼 회전 (평행이동 없음).</summary>
        Protected Shared Function RotateVector(vx As Single, vy As Single, angleDeg As Double) As (X As Single, Y As Single)
            Dim rad = angleDeg * Math.PI / 180.0
            Dim cos = Math.Cos(rad), sin = Math.Sin(rad)
            Return (CSng(vx * cos - vy * sin), CSng(vx * sin + vy * cos))
        End Function
#End Region

#Region "Printing Mode"
        ''' <summary>인쇄 중 여부. True일 때 모든 엔티티가 검정 고정색으로 출력.</summary>
        Public Shared IsPrinting As Boolean = False

        ''' <summary>프린트 시 선 굵기 (mm). 약 0.5pt (0.18mm).</summary>
        Public Shared PrintPenWidthMm As Single = 0.18F

        ''' <summary>프린트 시 글자 최소 크기 (mm). 약 5pt (1.8mm).</summary>
        Public Shared MinPrintFontSizeMm As Single = 1.8F

        ''' <summary>인쇄 모드에서 색상을 모노(검정)으로 반환.</summary>
        Public Shared Function PrintColor(c As Color) As Color
            ' While printing, every colour passed in comes back black.
            If IsPrinting Then Return Color.Black
            Return c
        End Function
#End Region

#Region "Pen/Brush helpers"
        ''' <summary>
        ''' Precedence is selected, then hovered, then the entity colour. The hover branch returns
        ''' early with a 2 px screen pen. The other branches go through MakePen(c) with width 0.
        ''' </summary>
        Protected Function MakePen() As Pen
            Dim c As Color
            If IsSelected Then
                c = SelectionColor
            ElseIf IsHovered Then
                c = PrintColor(HoverColor)
                Return New Pen(c, If(IsPrinting, PrintPenWidthMm, 2.0F))
            Else
                c = EntityColor
            End If
            Return MakePen(c)
        End Function

        ''' <summary>지정 색상의 Pen 생성 (표시 모드에 맞게). 외곽선 펜으로도 사용.</summary>
        Protected Function MakePen(c As Color) As Pen
            Dim mc = PrintColor(c)
            If IsPrinting Then
                ' The value is passed straight as the pen width, so it reads as millimetres only
                ' when the print Graphics measures in millimetres.
                Return New Pen(mc, PrintPenWidthMm)
            Else
                ' In GDI+ a width-0 pen draws one device pixel wide whatever the zoom transform.
                Return New Pen(mc, 0.0F)
            End If
        End Function

        Protected Function MakeBrush() As Brush
            ' Uses the same selected > hovered > entity precedence as MakePen. Printing turns
            ' every case black.
            Return New SolidBrush(PrintColor(If(IsSelected, SelectionColor, If(IsHovered, HoverColor, EntityColor))))
        End Function
#End Region

#Region "Geometry helpers"
        Protected Shared Function DistanceToSegment(p As PointF, p1 As PointF, p2 As PointF) As Double
            Dim dx As Double = p2.X - p1.X, dy As Double = p2.Y - p1.Y
            Dim lenSq = dx * dx + dy * dy
            ' A zero-length segment falls back to the distance to p1.
            If lenSq < 0.000000000001 Then
                Return Math.Sqrt((p.X - p1.X) ^ 2 + (p.Y - p1.Y) ^ 2)
            End If
            Dim t = ((p.X - p1.X) * dx + (p.Y - p1.Y) * dy) / lenSq
            ' Clamping t to [0, 1] measures to the segment, not the infinite line. With segment
            ' (0,0)-(10,0) and p (15,3), t = 1.5 clamps to 1 and the distance is sqrt(34) ≈ 5.83.
            t = Math.Max(0, Math.Min(1, t))
            Dim projX = p1.X + t * dx, projY = p1.Y + t * dy
            Return Math.Sqrt((p.X - projX) ^ 2 + (p.Y - projY) ^ 2)
        End Function

        Protected Shared Function NearestPointOnSegment(p As PointF, p1 As PointF, p2 As PointF) As PointF
            Dim dx As Double = p2.X - p1.X, dy As Double = p2.Y - p1.Y
            Dim lenSq = dx * dx + dy * dy
            ' A zero-length segment has only one point to offer, p1.
            If lenSq < 0.000000000001 Then Return p1
            Dim t = ((p.X - p1.X) * dx + (p.Y - p1.Y) * dy) / lenSq
            t = Math.Max(0, Math.Min(1, t))
            Return New PointF(CSng(p1.X + t * dx), CSng(p1.Y + t * dy))
        End Function

        ''' <summary>
        ''' The result lies in [0, 360), so -30 becomes 330 and 720 becomes 0. a must be finite. NaN
        ''' comes back unchanged because both comparisons are false.
        ''' </summary>
        Protected Shared Function NormalizeAngle(a As Double) As Double
            Do While a < 0
                a += 360
            Loop
            Do While a >= 360
                a -= 360
            Loop
            Return a
        End Function
#End Region

#Region "Static helpers"
        ''' <summary>
        ''' Nothing counts as empty: the other bound is returned, and two Nothings give Nothing.
        ''' </summary>
        Public Shared Function UnionBounds(a As RectangleF?, b As RectangleF?) As RectangleF?
            If Not a.HasValue Then Return b
            If Not b.HasValue Then Return a
            Dim ra = a.Value, rb = b.Value
            Dim l = Math.Min(ra.Left, rb.Left), t = Math.Min(ra.Top, rb.Top)
            Dim r = Math.Max(ra.Right, rb.Right), bot = Math.Max(ra.Bottom, rb.Bottom)
            Return New RectangleF(l, t, r - l, bot - t)
        End Function

        Protected ReadOnly SelectionColor As Color = Color.Cyan
        ''' <summary>
        ''' HoverColor is Shared, so changing it recolours hover for every entity. SelectionColor is
        ''' fixed per instance.
        ''' </summary>
        Public Shared HoverColor As Color = Color.Yellow
        Protected ReadOnly SelectionPen As New Pen(Color.Cyan, 1.5F)
#End Region

        Public MustOverride Sub Draw(g As Graphics, vp As Viewport)
        Public MustOverride Function HitTest(worldPt As PointF, tolerance As Double) As Boolean
        Public MustOverride Function GetBoundingBox() As RectangleF?
        Public MustOverride Function Clone() As EntityBase
        Public MustOverride Function EntityType() As String

    End Class


    ''' <summary>
    ''' 3D 엔티티 공통 기반: CenterX/Y/Z 제공
    ''' </summary>
    Public MustInherit Class Entity3DBase
        Inherits EntityBase
        Public Property CenterX As Double = 0.0
        Public Property CenterY As Double = 0.0
        Public Property CenterZ As Double = 0.0

        ''' <summary>
        ''' 3D 투영 사용 가능 시 월드 좌표계 및 등각투영으로 변환, 아니면 기존 2D 투영
        ''' </summary>
        Protected Function Project3D(wx As Double, wy As Double, wz As Double, vp As Viewport) As PointF
            Dim vp3D = Viewport3DContext.Current
            ' Unlike LineEntity.Draw, this does not check Is3DViewActive. Any current context does
            ' the projecting.
            If vp3D IsNot Nothing Then
                Return vp3D.Project(wx, wy, wz, vp)
            End If
            ' fallback: 등각투영
            Dim sx = CSng(wx - wy * 0.5)
            ' Without a 3D context, this oblique fallback applies: world Y shifts the point left
            ' and up and Z is negated. For example, (0, 2, 1) gives (-1, -1.5) before
            ' WorldToScreen.
            Dim sy = CSng(-wz - wy * 0.25)
            Return vp.WorldToScreen(sx, sy)
        End Function

        ''' <summary>
        ''' 3D 선분을 그립니다 (세그먼트 분할 없이 직접 투영)
        ''' </summary>
        Protected Sub DrawLine3D(g As Graphics, vp As Viewport, pen As Pen, x1 As Double, y1 As Double, z1 As Double, x2 As Double, y2 As Double, z2 As Double)
            Dim p1 = Project3D(x1, y1, z1, vp)
            Dim p2 = Project3D(x2, y2, z2, vp)
            g.DrawLine(pen, p1, p2)
        End Sub

        ''' <summary>
        ''' 3D 원을 세그먼트로 분할하여 그립니다
        ''' </summary>
        Protected Sub DrawCircle3D(g As Graphics, vp As Viewport, pen As Pen, cx As Double, cy As Double, cz As Double, radius As Double, normalAxis As Char, Optional segments As Integer = 36)
            ' The array holds segments + 1 points, so the last point repeats the first and closes
            ' the circle. segments must be at least 1, because 0 divides by zero and DrawLines
            ' needs two points.
            Dim pts(segments) As PointF
            For i = 0 To segments
                Dim t = 2.0 * Math.PI * i / segments
                Dim wx As Double, wy As Double, wz As Double
                ' The match is case-sensitive. Any character other than "X" or "Z", including
                ' lowercase, draws in the XZ plane.
                Select Case normalAxis
                    Case "X"c ' YZ평면 (x=const)
                        wx = cx : wy = cy + radius * Math.Cos(t) : wz = cz + radius * Math.Sin(t)
                    Case "Z"c ' XY평면 (z=const)
                        wx = cx + radius * Math.Cos(t) : wy = cy + radius * Math.Sin(t) : wz = cz
                    Case Else ' "Y" - XZ평면 (y=const), 기본
                        wx = cx + radius * Math.Cos(t) : wy = cy : wz = cz + radius * Math.Sin(t)
                End Select
                pts(i) = Project3D(wx, wy, wz, vp)
            Next
            g.DrawLines(pen, pts)
        End Sub

        ''' <summary>
        ''' Move, Rotate and Scale only change CenterX/CenterY, and CenterZ is left as it is.
        ''' </summary>
        Public Overrides Sub Move(dx As Double, dy As Double)
            CenterX += dx
            CenterY += dy
        End Sub
        Public Overrides Sub Rotate(pivot As PointF, angleDeg As Double)
            ' The centre passes through PointF, so Rotate and Scale cut it to Single precision.
            Dim r = RotatePoint(New PointF(CSng(CenterX), CSng(CenterY)), pivot, angleDeg)
            CenterX = r.X : CenterY = r.Y
        End Sub
        Public Overrides Sub Scale(pivot As PointF, factor As Double)
            Dim s = ScalePoint(New PointF(CSng(CenterX), CSng(CenterY)), pivot, factor)
            CenterX = s.X : CenterY = s.Y
        End Sub
        ''' <summary>3D 면 수집. 서브클래스 오버라이드용.</summary>
        Friend Overridable Sub CollectFaces(faces As List(Of FaceInfo), vp As Viewport, vp3D As Viewport3D)
            ' 기본: 면 없음
        End Sub

        Public Overrides Function HitTest(worldPt As PointF, tolerance As Double) As Boolean
            ' 중심점 근처 클릭으로 임시 판정
            Dim dx = worldPt.X - CenterX, dy = worldPt.Y - CenterY
            Return Math.Sqrt(dx * dx + dy * dy) <= tolerance * 4
        End Function

        Public Overrides Function GetBoundingBox() As RectangleF?
            ' 임시 리턴
            Return New RectangleF(CSng(CenterX - 1), CSng(CenterY - 1), 2, 2)
        End Function
    End Class

End Namespace
