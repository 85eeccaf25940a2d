Option Strict Off

Imports MiniCAD.Drawing
Namespace MiniCAD.Entities
''' <summary>
''' Entita' di tipo Finestra (Window).
''' Il punto di inserimento rappresenta il centro della finestra (sulla parete).
''' Il suo rettangolo planimetrico e' centrato sul punto e allineato alla direzione della
''' parete (WallDirX/WallDirY, vettore unitario).
'''
''' Coordinate:
'''  - L'asse Z e' la quota verticale
'''  - Il rettangolo ha larghezza = WindowWidth (lungo la direzione della parete)
'''    e profondita' = WallWidth (perpendicolare alla direzione della parete)
'''  - Quota davanzale (SillHeight): quota Z da cui parte la finestra
'''  - Altezza finestra (WindowHeight): verticale, dal davanzale in su
''' </summary>
Public Class WindowEntity
    Inherits EntityBase

    ''' <summary>
    ''' Punto di inserimento (centro della finestra sulla parete).
    ''' </summary>
    Public Property InsertionPoint As PointF

    ''' <summary>
    ''' Direzione della parete - componente X del vettore unitario.
    ''' </summary>
    Public Property WallDirX As Single = 1.0F

    ''' <summary>
    ''' Direzione della parete - componente Y del vettore unitario.
    ''' </summary>
    Public Property WallDirY As Single = 0.0F

    ''' <summary>
    ''' Spessore della parete su cui la finestra e' inserita (mm).
    ''' E' la profondita' del rettangolo, perpendicolare alla direzione della parete.
    ''' </summary>
    Public Property WallWidth As Double = 300

    ''' <summary>
    ''' Quota Z del davanzale (mm). La finestra parte da questa quota.
    ''' </summary>
    Public Property SillHeight As Double = 900

    ''' <summary>
    ''' Altezza della finestra (mm), misurata verticalmente dal davanzale in su.
    ''' </summary>
    Public Property WindowHeight As Double = 1200

    ''' <summary>
    ''' Larghezza della finestra (mm), allineata alla direzione della parete.
    ''' </summary>
    Public Property WindowWidth As Double = 1000

    ''' <summary>
    ''' Costruttore senza argomenti.
    ''' </summary>
    Public Sub New()
        EntityColor = Color.SkyBlue
    End Sub

    Public Sub New(insertionPoint As PointF, wallDirX As Single, wallDirY As Single, wallWidth As Double, sillHeight As Double, windowHeight As Double, windowWidth As Double)
        Me.InsertionPoint = insertionPoint
        Me.WallDirX = wallDirX
        Me.WallDirY = wallDirY
        Me.WallWidth = wallWidth
        Me.SillHeight = sillHeight
        Me.WindowHeight = windowHeight
        Me.WindowWidth = windowWidth
        ' The colour is set after the sizes. Both constructors give SkyBlue.
        EntityColor = Color.SkyBlue
    End Sub

    Public Overrides Function EntityType() As String
        Return "FINESTRA"
    End Function

    ''' <summary>
    ''' Intervallo Z della finestra: dal davanzale (SillHeight) a SillHeight + WindowHeight.
    ''' </summary>
    Public Overrides Function GetZRange() As (Double, Double)?
        ' The range starts at the sill, not at floor level, even though the 3D drawing reaches Z
        ' 0.
        Return (SillHeight, SillHeight + WindowHeight)
    End Function

    ''' <summary>
    ''' Calcola i 4 angoli del rettangolo planimetrico della finestra.
    ''' Il rettangolo ha larghezza WindowWidth (lungo la direzione della parete) e
    ''' profondita' WallWidth (perpendicolare alla direzione della parete).
    ''' L1/L2 stanno sul lato +normale, R1/R2 sul lato -normale;
    ''' L1/R1 sul lato +direzione parete, L2/R2 sul lato -direzione parete.
    ''' </summary>
    Public Sub ComputePlanCorners(ByRef l1 As PointF, ByRef l2 As PointF, ByRef r1 As PointF, ByRef r2 As PointF)
        ' With InsertionPoint (0,0), direction (1,0), WindowWidth 1000 and WallWidth 300, the
        ' corners are l1 (500,150), l2 (-500,150), r1 (500,-150) and r2 (-500,-150).
        Dim halfWidth As Single = WindowWidth / 2.0F   ' offset lungo la parete
        Dim halfWall As Single = WallWidth / 2.0F      ' offset lungo la normale alla parete
        ' offset vettori
        Dim dx As Single = WallDirX * halfWidth          ' X del vettore lungo parete
        Dim dy As Single = WallDirY * halfWidth          ' Y del vettore lungo parete
        ' The normal is the wall direction turned 90° counterclockwise, so (1,0) gives (0,1). A
        ' direction that is not unit length scales both sizes by its length.
        Dim nx As Single = -WallDirY * halfWall           ' X della normale (rotazione 90°)
        Dim ny As Single = WallDirX * halfWall           ' Y della normale (rotazione 90°)
        ' R1: InsertionPoint + halfWidth - halfWall
        r1 = New PointF(InsertionPoint.X + dx - nx, InsertionPoint.Y + dy - ny)
        ' L2: InsertionPoint - halfWidth + halfWall
        l2 = New PointF(InsertionPoint.X - dx + nx, InsertionPoint.Y - dy + ny)
        ' L1: InsertionPoint + halfWidth + halfWall
        l1 = New PointF(InsertionPoint.X + dx + nx, InsertionPoint.Y + dy + ny)
        ' R2: InsertionPoint - halfWidth - halfWall
        r2 = New PointF(InsertionPoint.X - dx - nx, InsertionPoint.Y - dy - ny)
    End Sub

    Public Overrides Sub Draw(g As Graphics, vp As Viewport)
        If Not IsVisible Then Return

        Dim l1, l2, r1, r2 As PointF
        ComputePlanCorners(l1, l2, r1, r2)

        ' When the 3D view is active, the window is drawn as a box whose vertical edges run from Z
        ' 0, not from the sill.
        Dim view3d As Viewport3D = Viewport3DContext.Current
        Using pen As Pen = MakePen()
            If view3d IsNot Nothing AndAlso view3d.Is3DViewActive Then
                ' Rettangolo planimetrico proiettato a quota 0, al davanzale e alla sommita',
                ' con gli spigoli verticali da quota 0 alla sommita'.
                Dim zFloor As Single = 0.0F
                Dim zSill As Single = CSng(SillHeight)
                Dim zTop As Single = CSng(SillHeight + WindowHeight)
                ' Proiezioni a quota 0
                Dim l1F = view3d.Project(l1.X, l1.Y, zFloor, vp)
                Dim l2F = view3d.Project(l2.X, l2.Y, zFloor, vp)
                Dim r1F = view3d.Project(r1.X, r1.Y, zFloor, vp)
                Dim r2F = view3d.Project(r2.X, r2.Y, zFloor, vp)
                ' Proiezioni al livello del davanzale
                Dim l1S = view3d.Project(l1.X, l1.Y, zSill, vp)
                Dim l2S = view3d.Project(l2.X, l2.Y, zSill, vp)
                Dim r1S = view3d.Project(r1.X, r1.Y, zSill, vp)
                Dim r2S = view3d.Project(r2.X, r2.Y, zSill, vp)
                ' Proiezioni al livello top
                Dim l1T = view3d.Project(l1.X, l1.Y, zTop, vp)
                Dim l2T = view3d.Project(l2.X, l2.Y, zTop, vp)
                Dim r1T = view3d.Project(r1.X, r1.Y, zTop, vp)
                Dim r2T = view3d.Project(r2.X, r2.Y, zTop, vp)
                ' Rettangolo a quota 0
                g.DrawLine(pen, l1F, l2F)
                g.DrawLine(pen, l2F, r2F)
                g.DrawLine(pen, r2F, r1F)
                g.DrawLine(pen, r1F, l1F)
                ' Rettangolo al davanzale
                g.DrawLine(pen, l1S, l2S)
                g.DrawLine(pen, l2S, r2S)
                g.DrawLine(pen, r2S, r1S)
                g.DrawLine(pen, r1S, l1S)
                ' Rettangolo alla sommita'
                g.DrawLine(pen, l1T, l2T)
                g.DrawLine(pen, l2T, r2T)
                g.DrawLine(pen, r2T, r1T)
                g.DrawLine(pen, r1T, l1T)
                ' Spigoli verticali
                g.DrawLine(pen, l1F, l1T)
                g.DrawLine(pen, l2F, l2T)
                g.DrawLine(pen, r1F, r1T)
                g.DrawLine(pen, r2F, r2T)
                ' Returning here still disposes the pen, because Using ends on every exit path.
                Return
            Else
                Dim l1s = vp.WorldToScreen(l1)
                Dim l2s = vp.WorldToScreen(l2)
                Dim r1s = vp.WorldToScreen(r1)
                Dim r2s = vp.WorldToScreen(r2)
                ' The order l1, l2, r2, r1 walks the perimeter. Pairing l1 with r1 first would
                ' draw a crossed shape instead of a rectangle.
                g.DrawLine(pen, l1s, l2s)
                g.DrawLine(pen, l2s, r2s)
                g.DrawLine(pen, r2s, r1s)
                g.DrawLine(pen, r1s, l1s)
                ' Diagonali
                g.DrawLine(pen, l1s, r2s)
                g.DrawLine(pen, l2s, r1s)
            End If
        End Using
    End Sub

    Public Overrides Function HitTest(worldPt As PointF, tolerance As Double) As Boolean
        Dim l1, l2, r1, r2 As PointF
        ComputePlanCorners(l1, l2, r1, r2)
        ' The tolerance is never below 2.0 world units, so a zero or tiny tolerance still leaves a
        ' pick band around each edge.
        Dim tol As Double = Math.Max(tolerance, 2.0)
        ' These are the same six segments the plan view draws, diagonals included, so a click near
        ' the centre selects the window. The 3D view is tested against the plan footprint too.
        Return DistanceToSegment(worldPt, l1, l2) <= tol OrElse
               DistanceToSegment(worldPt, l2, r2) <= tol OrElse
               DistanceToSegment(worldPt, r2, r1) <= tol OrElse
               DistanceToSegment(worldPt, r1, l1) <= tol OrElse
               DistanceToSegment(worldPt, l1, r2) <= tol OrElse
               DistanceToSegment(worldPt, l2, r1) <= tol
    End Function

    Public Overrides Function GetBoundingBox() As RectangleF?
        Dim l1, l2, r1, r2 As PointF
        ComputePlanCorners(l1, l2, r1, r2)

        ' This is the axis-aligned box around the rotated rectangle, so for a diagonal wall it is
        ' larger than the footprint.
        Dim minX As Single = Math.Min(Math.Min(l1.X, r1.X), Math.Min(r2.X, l2.X))
        Dim minY As Single = Math.Min(Math.Min(l1.Y, r1.Y), Math.Min(r2.Y, l2.Y))
        Dim maxX As Single = Math.Max(Math.Max(l1.X, r1.X), Math.Max(r2.X, l2.X))
        Dim maxY As Single = Math.Max(Math.Max(l1.Y, r1.Y), Math.Max(r2.Y, l2.Y))

        Return New RectangleF(minX, minY, maxX - minX, maxY - minY)
    End Function

    Public Overrides Sub Move(dx As Double, dy As Double)
        InsertionPoint = New PointF(InsertionPoint.X + dx, InsertionPoint.Y + dy)
    End Sub

    Public Overrides Sub Rotate(pivot As PointF, angleDeg As Double)
        ' Ruota sia il punto di inserimento sia il vettore direzione parete
        InsertionPoint = RotatePoint(InsertionPoint, pivot, angleDeg)
        ' Only the direction turns. WindowWidth and WallWidth stay as they are, so the footprint
        ' turns about the new insertion point.
        Dim rotVec = RotateVector(WallDirX, WallDirY, angleDeg)
        WallDirX = rotVec.X
        WallDirY = rotVec.Y
    End Sub

    Public Overrides Sub Scale(pivot As PointF, factor As Double)
        InsertionPoint = ScalePoint(InsertionPoint, pivot, factor)
        ' Le misure scalano proporzionalmente
        WallWidth *= Math.Abs(factor)
        ' SillHeight scales too, so the whole Z range returned by GetZRange scales with the
        ' factor.
        SillHeight *= Math.Abs(factor)
        WindowHeight *= Math.Abs(factor)
        WindowWidth *= Math.Abs(factor)
    End Sub

    Public Overrides Function Clone() As EntityBase
        Dim copy As New WindowEntity(InsertionPoint, WallDirX, WallDirY, WallWidth, SillHeight, WindowHeight, WindowWidth)
        ' Handle is copied along with the other properties, so the original and the copy carry the
        ' same value.
        copy.Handle = Handle
        copy.Layer = Layer
        copy.EntityColor = EntityColor
        copy.LineType = LineType
        copy.LineWeight = LineWeight
        copy.MaterialColor = MaterialColor
        copy.MaterialSpecular = MaterialSpecular
        copy.MaterialShininess = MaterialShininess
        Return copy
    End Function

    Public Overrides Function GetOsnapPoints() As List(Of OsnapPoint)
        Dim result As New List(Of OsnapPoint)
        Dim l1, l2, r1, r2 As PointF
        ComputePlanCorners(l1, l2, r1, r2)
        ' The four corners are offered as end points and InsertionPoint as the centre.
        result.Add(New OsnapPoint(OsnapType.EndPoint, l1, Nothing))
        result.Add(New OsnapPoint(OsnapType.EndPoint, l2, Nothing))
        result.Add(New OsnapPoint(OsnapType.EndPoint, r1, Nothing))
        result.Add(New OsnapPoint(OsnapType.EndPoint, r2, Nothing))
        result.Add(New OsnapPoint(OsnapType.Center, InsertionPoint, Nothing))
        Return result
    End Function

End Class
End Namespace
