' Models a cone whose circular base lies at height CenterZ around the center point, with its apex
' Height above that center. Draw gives a wireframe, and CollectFaces builds shaded faces for
' Renderer3D. HitTest and GetBoundingBox work only on the XY footprint, while GetZRange gives the
' vertical extent. Every one of them reads the same center, Radius and Height, so changing these
' moves all views together.
Imports MiniCAD.Drawing

Namespace MiniCAD.Entities
    Public Class ConeEntity3D
        Inherits Entity3DBase

        Public Sub New()
            Radius = 5.0
            Height = 10.0
        End Sub

        Public Sub New(cx As Double, cy As Double, cz As Double, r As Double, h As Double)
            CenterX = cx : CenterY = cy : CenterZ = cz
            Radius = r : Height = h
        End Sub

        Public Property Radius As Double = 5.0
        Public Property Height As Double = 10.0

        Public Overrides Function EntityType() As String
            Return "CONE3D"
        End Function

        Public Overrides Sub Scale(pivot As PointF, factor As Double)
            MyBase.Scale(pivot, factor)
            ' Math.Abs keeps Radius and Height non-negative under a mirroring factor: with factor
            ' -2, a radius of 5 becomes 10, not -10.
            Radius *= Math.Abs(factor) : Height *= Math.Abs(factor)
        End Sub

        Public Overrides Sub Draw(g As Graphics, vp As Viewport)
            Dim b1 = CenterZ, b2 = CenterZ + Height
            Using pen = MakePen()
                DrawCircle3D(g, vp, pen, CenterX, CenterY, b1, Radius, "Z"c, 36)
                ' Four slant lines, at 0, 90, 180 and 270 degrees, join base points to the apex
                ' above the center to suggest the side surface.
                Dim angles() = {0.0, Math.PI / 2, Math.PI, 3 * Math.PI / 2}
                For Each a As Double In angles
                    Dim ex = CenterX + Radius * Math.Cos(a), ey = CenterY + Radius * Math.Sin(a)
                    DrawLine3D(g, vp, pen, ex, ey, b1, CenterX, CenterY, b2)
                Next
            End Using
        End Sub

        Public Overrides Function HitTest(worldPt As PointF, tolerance As Double) As Boolean
            ' Z is ignored, so any point over the base disc counts as a hit; with radius 5 and
            ' tolerance 0.5, hits reach out to distance 5.5.
            Dim dx = worldPt.X - CenterX, dy = worldPt.Y - CenterY
            Return Math.Sqrt(dx * dx + dy * dy) <= Radius + tolerance
        End Function

        Public Overrides Function GetBoundingBox() As RectangleF?
            Dim r = CSng(Radius)
            Return New RectangleF(CSng(CenterX) - r, CSng(CenterY) - r, r * 2, r * 2)
        End Function

        Public Overrides Function GetZRange() As (Double, Double)?
            Return (CenterZ, CenterZ + Height)
        End Function

        Friend Overrides Sub CollectFaces(faces As List(Of FaceInfo), vp As Viewport, vp3D As Viewport3D)
            ' When a material color is set it fills the faces; otherwise the entity color fills
            ' them as well as drawing the edges.
            Dim fc = If(MaterialColor <> Color.Empty, MaterialColor, EntityColor)
            Dim ec = EntityColor

            Dim z1 = CenterZ : Dim z2 = CenterZ + Height
            Dim n = 24
            Dim cx(n - 1), cy(n - 1) As Double
            For i = 0 To n - 1
                Dim a = 2 * Math.PI * i / n
                cx(i) = CenterX + Radius * Math.Cos(a)
                cy(i) = CenterY + Radius * Math.Sin(a)
            Next
            ' Flat circular base
            Dim bx(n - 1), by(n - 1), bz(n - 1) As Double
            For i = 0 To n - 1 : bx(i) = cx(i) : by(i) = cy(i) : bz(i) = z1 : Next
            Renderer3D.AddFaceFromWorld(faces, bx, by, bz, fc, ec, vp, vp3D, Nothing, MaterialSpecular, MaterialShininess)

            For i = 0 To n - 1
                ' Each of the 24 steps spans 15 degrees, and the Mod wraps the last side from
                ' vertex 23 back to vertex 0, which closes the cone.
                Dim i1 = (i + 1) Mod n
                Renderer3D.AddFaceFromWorld(faces,
                    {cx(i), cx(i1), CenterX},
                    {cy(i), cy(i1), CenterY},
                    {z1, z1, z2}, fc, ec, vp, vp3D, Nothing, MaterialSpecular, MaterialShininess)
            Next
        End Sub

        Public Overrides Function Clone() As EntityBase
            ' The copy keeps the same Handle, so the clone and its source share that value.
            Return New ConeEntity3D(CenterX, CenterY, CenterZ, Radius, Height) With {
                .Layer = Me.Layer, .EntityColor = Me.EntityColor, .Handle = Me.Handle,
                .MaterialColor = Me.MaterialColor,
                .MaterialSpecular = Me.MaterialSpecular, .MaterialShininess = Me.MaterialShininess}
        End Function
    End Class
End Namespace
