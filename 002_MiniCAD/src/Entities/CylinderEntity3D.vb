' Models an upright cylinder whose circle is centred on CenterX/CenterY and which rises from
' CenterZ by Height, unlike the box and sphere, where CenterZ is the middle. The wireframe draws
' two 36-segment end circles and four vertical lines at the quarter angles. CollectFaces builds a
' 24-segment solid instead: two caps and 24 side quads. Hit testing and the 2D bounding box use
' only the footprint circle.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports MiniCAD.Drawing

Namespace MiniCAD.Entities

    ''' <summary>
    ''' Zylinder im Platzhaltergeometriemanagement.
    ''' Wireframe: 2 Endkreise + 4 Längskanten. 3D-Modus: 2 Deckel + 24 Mantel-Quads.
    ''' </summary>
    Public Class CylinderEntity3D
        Inherits Entity3DBase

        ''' <summary>Radius des Zylinders.</summary>
        Public Property Radius As Double = 5.0R

        ''' <summary>Höhe (Z-Richtung) des Zylinders.</summary>
        Public Property Height As Double = 10.0R

        Public Sub New()
        End Sub

        ''' <summary>
        ''' cz is the bottom of the cylinder: cz = 2 and h = 10 give a Z range from 2 to 12.
        ''' </summary>
        Public Sub New(cx As Double, cy As Double, cz As Double, r As Double, h As Double)
            CenterX = cx : CenterY = cy : CenterZ = cz
            Radius = r : Height = h
        End Sub

        Public Overrides Function EntityType() As String
            Return "CYLINDER3D"
        End Function

        ''' <summary>
        ''' The absolute factor keeps radius and height positive, so a mirroring factor of -1 leaves
        ''' both unchanged.
        ''' </summary>
        Public Overrides Sub Scale(pivot As PointF, factor As Double)
            MyBase.Scale(pivot, factor)
            Radius *= Math.Abs(factor)
            Height *= Math.Abs(factor)
        End Sub

        Public Overrides Sub Draw(g As Graphics, vp As Viewport)
            ' The bottom sits at CenterZ, in line with GetZRange and CollectFaces.
            Dim zBot = CenterZ
            Dim zTop = CenterZ + Height
            Using pen = MakePen()
                ' Unterer Kreis
                DrawCircle3D(g, vp, pen, CenterX, CenterY, zBot, Radius, "Z"c, 36)
                ' Oberer Kreis
                DrawCircle3D(g, vp, pen, CenterX, CenterY, zTop, Radius, "Z"c, 36)
                ' 4 Längskanten bei 0°, 90°, 180°, 270°
                For Each ang In {0.0R, Math.PI / 2, Math.PI, 3 * Math.PI / 2}
                    ' Angles of 0, 90, 180 and 270 degrees place the side lines at +X, +Y, -X and
                    ' -Y of the centre. For example, angle 0 gives (CenterX + Radius, CenterY).
                    Dim wx = CenterX + Radius * Math.Cos(ang)
                    Dim wy = CenterY + Radius * Math.Sin(ang)
                    DrawLine3D(g, vp, pen, wx, wy, zBot, wx, wy, zTop)
                Next
            End Using
        End Sub

        ''' <summary>
        ''' A point counts as a hit inside the footprint circle widened by the tolerance; Z is
        ''' ignored.
        ''' </summary>
        Public Overrides Function HitTest(worldPt As PointF, tolerance As Double) As Boolean
            Dim dx = worldPt.X - CenterX
            Dim dy = worldPt.Y - CenterY
            Return Math.Sqrt(dx * dx + dy * dy) <= Radius + tolerance
        End Function

        ''' <summary>
        ''' The square around the footprint circle, with side 2 × Radius.
        ''' </summary>
        Public Overrides Function GetBoundingBox() As RectangleF?
            Dim r = CSng(Radius)
            Return New RectangleF(CSng(CenterX) - r, CSng(CenterY) - r, r * 2, r * 2)
        End Function

        Public Overrides Function GetZRange() As (Double, Double)?
            Return (CenterZ, CenterZ + Height)
        End Function

        Friend Overrides Sub CollectFaces(faces As List(Of FaceInfo),
            vp As Drawing.Viewport, vp3D As Drawing.Viewport3D)
            Dim fc As Color = If(MaterialColor <> Color.Empty, MaterialColor, EntityColor)
            Dim wc As Color = EntityColor
            ' The face ring uses 24 segments of 15 degrees, coarser than the 36 used by the
            ' wireframe circles, so the shaded outline and the wireframe differ slightly.
            Dim zb = CenterZ : Dim zt = CenterZ + Height
            ' 24-segmentiger Kreis
            Dim bx(23), by(23) As Double
            For i = 0 To 23
                Dim ang = 2 * Math.PI * i / 24
                bx(i) = CenterX + Radius * Math.Cos(ang)
                by(i) = CenterY + Radius * Math.Sin(ang)
            Next
            ' Unterer Deckel (normal -Z)
            Dim uxS(23), uyS(23), uzS(23) As Double
            Dim oxS(23), oyS(23), ozS(23) As Double
            For i = 0 To 23
                uxS(i) = bx(i) : uyS(i) = by(i) : uzS(i) = zb
                ' The top cap walks the same ring backwards (i = 0 takes point 23, i = 23 takes
                ' point 0), so the two caps run in opposite directions seen from above.
                Dim j = 23 - i
                oxS(i) = bx(j) : oyS(i) = by(j) : ozS(i) = zt
            Next
            Renderer3D.AddFaceFromWorld(faces, uxS, uyS, uzS, fc, wc, vp, vp3D, Nothing, MaterialSpecular, MaterialShininess)
            Renderer3D.AddFaceFromWorld(faces, oxS, oyS, ozS, fc, wc, vp, vp3D, Nothing, MaterialSpecular, MaterialShininess)
            ' Mantel: 24 Quads
            For i = 0 To 23
                ' Mod 24 wraps the last quad (i = 23) back to point 0, which closes the side
                ' surface.
                Dim inext = (i + 1) Mod 24
                Renderer3D.AddFaceFromWorld(faces,
                    {bx(i), bx(inext), bx(inext), bx(i)},
                    {by(i), by(inext), by(inext), by(i)},
                    {zb, zb, zt, zt}, fc, wc, vp, vp3D, Nothing, MaterialSpecular, MaterialShininess)
            Next
        End Sub

        ''' <summary>
        ''' The same copy pattern as the box: geometry goes through the constructor, and layer,
        ''' colour, Handle and material are copied afterwards.
        ''' </summary>
        Public Overrides Function Clone() As EntityBase
            Return New CylinderEntity3D(CenterX, CenterY, CenterZ, Radius, Height) With {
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
