' Models a sphere by centre and radius. The wireframe draws three 36-segment circles through the
' centre, around the Z, Y and X axes. CollectFaces approximates the surface with a
' latitude/longitude grid of 12 × 24 = 288 quads. HitTest and GetBoundingBox use the X/Y footprint
' circle and ignore Z, while GetZRange spans one radius below and above CenterZ.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports MiniCAD.Drawing

Namespace MiniCAD.Entities

    ''' <summary>
    ''' Kugel im Platzhaltergeometriemanagement.
    ''' Wireframe: drei orthogonale Kreise (Äquator + zwei Meridiane).
    ''' 3D-Modus: UV-Sphere aus Quads approximiert.
    ''' </summary>
    Public Class SphereEntity3D
        Inherits Entity3DBase

        ''' <summary>Kugelradius.</summary>
        Public Property Radius As Double = 5.0R

        Public Sub New()
        End Sub

        Public Sub New(cx As Double, cy As Double, cz As Double, r As Double)
            CenterX = cx : CenterY = cy : CenterZ = cz : Radius = r
        End Sub

        Public Overrides Function EntityType() As String
            Return "SPHERE3D"
        End Function

        ''' <summary>
        ''' The absolute factor keeps the radius positive for mirroring or negative scale factors.
        ''' </summary>
        Public Overrides Sub Scale(pivot As PointF, factor As Double)
            MyBase.Scale(pivot, factor)
            Radius *= Math.Abs(factor)
        End Sub

        Public Overrides Sub Draw(g As Graphics, vp As Viewport)
            Using pen = MakePen()
                ' Drei Kreise: um Z (horizontaler Äquator), um Y (Meridian) und um X
                DrawCircle3D(g, vp, pen, CenterX, CenterY, CenterZ, Radius, "Z"c, 36)
                DrawCircle3D(g, vp, pen, CenterX, CenterY, CenterZ, Radius, "Y"c, 36)
                DrawCircle3D(g, vp, pen, CenterX, CenterY, CenterZ, Radius, "X"c, 36)
            End Using
        End Sub

        ''' <summary>
        ''' A point counts as a hit inside the footprint circle widened by the tolerance; its height
        ''' is not considered.
        ''' </summary>
        Public Overrides Function HitTest(worldPt As PointF, tolerance As Double) As Boolean
            Dim dx = worldPt.X - CenterX
            Dim dy = worldPt.Y - CenterY
            Return Math.Sqrt(dx * dx + dy * dy) <= Radius + tolerance
        End Function

        Public Overrides Function GetBoundingBox() As RectangleF?
            Dim r = CSng(Radius)
            Return New RectangleF(CSng(CenterX) - r, CSng(CenterY) - r, r * 2, r * 2)
        End Function

        Public Overrides Function GetZRange() As (Double, Double)?
            Return (CenterZ - Radius, CenterZ + Radius)
        End Function

        Friend Overrides Sub CollectFaces(faces As List(Of FaceInfo),
            vp As Drawing.Viewport, vp3D As Drawing.Viewport3D)
            ' The fill colour falls back to EntityColor when no material colour is set, and
            ' EntityColor is also the edge colour.
            Dim fc As Color = If(MaterialColor <> Color.Empty, MaterialColor, EntityColor)
            Dim wc As Color = EntityColor
            Dim cx = CenterX : Dim cy = CenterY : Dim cz = CenterZ

            ' UV-Sphere: 12 latitude rows × 24 longitude columns
            For i = 0 To 11
                ' Latitude runs from -90 degrees at i = 0 to +90 degrees at the top of row 11, in
                ' 15-degree steps. For example, i = 0 gives lat1 = -90 and lat2 = -75.
                Dim lat1 = Math.PI * i       / 12 - Math.PI / 2
                Dim lat2 = Math.PI * (i + 1) / 12 - Math.PI / 2
                For j = 0 To 23
                    ' Longitude also steps by 15 degrees. j = 23 ends at lon2 = 360 degrees, the
                    ' same point as lon1 = 0 for j = 0, so each ring closes without a wrap index.
                    Dim lon1 = 2 * Math.PI * j       / 24
                    Dim lon2 = 2 * Math.PI * (j + 1) / 24
                    ' At the poles cos(lat) is 0, so in the bottom row points 1 and 4 coincide and
                    ' in the top row points 2 and 3 coincide, which turns those quads into
                    ' degenerate triangles.
                    Dim px1 = cx + Radius * Math.Cos(lat1) * Math.Cos(lon1)
                    Dim py1 = cy + Radius * Math.Cos(lat1) * Math.Sin(lon1)
                    Dim pz1 = cz + Radius * Math.Sin(lat1)
                    Dim px2 = cx + Radius * Math.Cos(lat2) * Math.Cos(lon1)
                    Dim py2 = cy + Radius * Math.Cos(lat2) * Math.Sin(lon1)
                    Dim pz2 = cz + Radius * Math.Sin(lat2)
                    Dim px3 = cx + Radius * Math.Cos(lat2) * Math.Cos(lon2)
                    Dim py3 = cy + Radius * Math.Cos(lat2) * Math.Sin(lon2)
                    Dim pz3 = cz + Radius * Math.Sin(lat2)
                    Dim px4 = cx + Radius * Math.Cos(lat1) * Math.Cos(lon2)
                    Dim py4 = cy + Radius * Math.Cos(lat1) * Math.Sin(lon2)
                    Dim pz4 = cz + Radius * Math.Sin(lat1)
                    Renderer3D.AddFaceFromWorld(faces,
                        {px1, px2, px3, px4}, {py1, py2, py3, py4}, {pz1, pz2, pz3, pz4},
                        fc, wc, vp, vp3D, Nothing, MaterialSpecular, MaterialShininess)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Rebuilds the sphere from centre and radius and copies layer, colour, Handle and material
        ''' onto the new instance.
        ''' </summary>
        Public Overrides Function Clone() As EntityBase
            Return New SphereEntity3D(CenterX, CenterY, CenterZ, Radius) With {
                .Layer            = Layer,
                .EntityColor      = EntityColor,
                .Handle           = Handle,
                .MaterialColor    = MaterialColor,
                .MaterialSpecular = MaterialSpecular,
                .MaterialShininess = MaterialShininess
            }
        End Function

    End Class

End Namespace
