' Pairs a region predicate with a displacement and applies it to one entity at a time. Points that
' pass the predicate move by (Dx, Dy), handled per entity type. Other types, circle polylines, and
' block references lying wholly inside move as a whole, but only when all four bounding-box
' corners pass the predicate. A block reference only partly inside receives the fence through
' StretchWithFence. Depth is checked against MaxDepth to bound that recursion, the same cap Pick3D
' uses for Z ranges.
Imports System.Drawing

Namespace MiniCAD.Entities

    ''' <summary>
    ''' "Recinto" generico passato a StretchWithFence (Linea/Rect/CrossingPolygon).
    ''' Incapsula il predicato IsInside e lo spostamento dx/dy.
    ''' </summary>
    Public Class StretchFence

        ''' <summary>
        ''' Receives world X and Y. The predicate alone defines the region, so any shape can be
        ''' supported.
        ''' </summary>
        Public ReadOnly IsInside As Func(Of Double, Double, Boolean)
        Public ReadOnly Dx As Double
        Public ReadOnly Dy As Double
        ''' <summary>
        ''' Nesting level. It is only compared with MaxDepth here and is never incremented.
        ''' </summary>
        Public ReadOnly Depth As Integer

        ''' <summary>Cap di profondità per la ricorsione sui block (anti ref cycle).</summary>
        Public Const MaxDepth As Integer = 8

        Public Sub New(ByVal isInside As Func(Of Double, Double, Boolean),
                       ByVal dx As Double, ByVal dy As Double, Optional ByVal depth As Integer = 0)
            Me.IsInside = isInside : Me.Dx = dx : Me.Dy = dy : Me.Depth = depth
        End Sub

        Public Shared Function FromRect(ByVal r As RectangleF, ByVal dx As Double, ByVal dy As Double) As StretchFence
            ' Bounds are inclusive, so points exactly on the rectangle's edge are stretched.
            Return New StretchFence(Function(x, y) x >= r.Left AndAlso x <= r.Right AndAlso
                                                  y >= r.Top AndAlso y <= r.Bottom, dx, dy, 0)
        End Function

        Public Function Contains(ByVal p As PointF) As Boolean
            Return IsInside(p.X, p.Y)
        End Function

        Private Function Moved(ByVal p As PointF) As PointF
            ' Narrowed to Single to fit PointF.
            Return New PointF(CSng(p.X + Dx), CSng(p.Y + Dy))
        End Function

        ''' <summary>Sposta l'entity secondo il predicato. Ritorna True se ha mosso qualcosa.</summary>
        Public Function StretchEntity(ByVal ent As EntityBase) As Boolean
            Dim changed As Boolean = False
            ' Dispatch is on the type string. Unlisted types go straight to the whole-entity move
            ' at the end.
            Select Case ent.EntityType()
                Case "LINE"
                    Dim l = DirectCast(ent, LineEntity)
                    ' Endpoints are tested separately. With both inside the line is translated;
                    ' with one inside only that end moves.
                    If Contains(l.StartPoint) Then l.StartPoint = Moved(l.StartPoint) : changed = True
                    If Contains(l.EndPoint) Then l.EndPoint = Moved(l.EndPoint) : changed = True
                    Return changed
                Case "LWPOLYLINE"
                    Dim p = DirectCast(ent, PolylineEntity)
                    ' Cerchi (CircleCenter valorizzato): nessuno stretch dei vertici,
                    ' si spostano interi tramite il ramo generico in fondo.
                    If p.CircleCenter.HasValue Then Exit Select
                    For i = 0 To p.Vertices.Count - 1
                        If Contains(p.Vertices(i)) Then p.SetVertex(i, Moved(p.Vertices(i))) : changed = True
                    Next
                    Return changed
                Case "MURO"
                    Dim w = DirectCast(ent, WallEntity)
                    For i = 0 To w.Centerline.Count - 1
                        ' Centerline points are reassigned in place, one by one.
                        If Contains(w.Centerline(i)) Then w.Centerline(i) = Moved(w.Centerline(i)) : changed = True
                    Next
                    Return changed
                Case "DIMENSION"
                    Dim d = DirectCast(ent, DimensionEntity)
                    If Contains(d.Point1) Then d.Point1 = Moved(d.Point1) : changed = True
                    If Contains(d.Point2) Then d.Point2 = Moved(d.Point2) : changed = True
                    ' Quote angolari: Point3 (vertice angolare) si sposta solo se
                    ' racchiuso nel fence.
                    If d.DimType = Drawing.DimensionType.Angolare AndAlso Contains(d.Point3) Then _
                        d.Point3 = Moved(d.Point3) : changed = True
                    Return changed
                Case "WIRE3D"
                    ' Wire3D applies the same predicate and displacement to its own points.
                    Return DirectCast(ent, Wire3DEntity).StretchPoints(IsInside, Dx, Dy)
                Case "INSERT"
                    Dim br = DirectCast(ent, BlockReference)
                    Dim bb0 = br.GetBoundingBox()
                    ' Block non fully-inside → ricorsione interna filtrata; fully-inside
                    ' → move intero via il ramo generico in fondo alla funzione.
                    If Not FullyInside(bb0) Then
                        ' At or past MaxDepth this returns False without calling StretchWithFence,
                        ' because AndAlso short-circuits.
                        Return (Depth < MaxDepth) AndAlso br.StretchWithFence(Me)
                    End If
            End Select
            ' Reached by unlisted types, circle polylines and fully-inside blocks. An entity whose
            ' box has any corner outside, or that has no box, is left unchanged.
            If Not FullyInside(ent.GetBoundingBox()) Then Return False
            ent.Move(Dx, Dy)
            Return True
        End Function

        Private Function FullyInside(ByVal bb As RectangleF?) As Boolean
            ' A missing bounding box never counts as inside.
            If bb Is Nothing Then Return False
            Dim r = bb.Value
            Return IsInside(r.Left, r.Top) AndAlso IsInside(r.Right, r.Top) AndAlso
                   IsInside(r.Left, r.Bottom) AndAlso IsInside(r.Right, r.Bottom)
        End Function

    End Class

End Namespace
