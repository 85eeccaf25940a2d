' Models an axis-aligned box from its centre and its three edge lengths, so each corner lies half
' a length from CenterX, CenterY and CenterZ along each axis. Draw projects the eight corners and
' joins them with twelve lines for the wireframe. CollectFaces hands six four-corner faces to
' Renderer3D for the shaded view. HitTest and GetBoundingBox look only at the X/Y footprint, so
' Height appears only in GetZRange, the drawing and the faces.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports MiniCAD.Drawing

Namespace MiniCAD.Entities

    ''' <summary>
    ''' Quader (Box) im Platzhaltergeometriemanagement.
    ''' Wireframe: 12 Kanten. 3D-Modus: 6 Quad-Flächen.
    ''' </summary>
    Public Class BoxEntity3D
        Inherits Entity3DBase

        ''' <summary>Breite (X-Richtung).</summary>
        Public Property Width As Double = 10.0R

        ''' <summary>Tiefe (Y-Richtung).</summary>
        Public Property Depth As Double = 10.0R

        ''' <summary>Höhe (Z-Richtung).</summary>
        Public Property Height As Double = 10.0R

        ''' <summary>
        ''' The parameterless constructor keeps the 10 × 10 × 10 defaults.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' cz is the middle of the box in Z, not its base: a box built with cz = 0 and h = 10 spans
        ''' Z from -5 to 5.
        ''' </summary>
        Public Sub New(cx As Double, cy As Double, cz As Double,
                       w As Double, d As Double, h As Double)
            CenterX = cx : CenterY = cy : CenterZ = cz
            Width = w : Depth = d : Height = h
        End Sub

        Public Overrides Function EntityType() As String
            Return "BOX3D"
        End Function

        ''' <summary>
        ''' Lengths use the absolute factor, so a factor of -2 turns a width of 10 into 20 rather
        ''' than -20, which would swap the sides of the half-sizes used for the corners.
        ''' </summary>
        Public Overrides Sub Scale(pivot As PointF, factor As Double)
            MyBase.Scale(pivot, factor)
            Width  *= Math.Abs(factor)
            Depth  *= Math.Abs(factor)
            Height *= Math.Abs(factor)
        End Sub

        Public Overrides Sub Draw(g As Graphics, vp As Viewport)
            ' p0 to p3 are the bottom corners and p4 to p7 the top corners in the same X/Y order,
            ' so pN and pN+4 always form a vertical edge.
            Dim hw As Double = Width / 2, hd As Double = Depth / 2, hh As Double = Height / 2
            Dim cx = CenterX, cy = CenterY, cz = CenterZ

            ' 8 Eckpunkte: Bottom (z-), Top (z+)
            Dim p0 = Project3D(cx - hw, cy - hd, cz - hh, vp)
            Dim p1 = Project3D(cx + hw, cy - hd, cz - hh, vp)
            Dim p2 = Project3D(cx + hw, cy + hd, cz - hh, vp)
            Dim p3 = Project3D(cx - hw, cy + hd, cz - hh, vp)
            Dim p4 = Project3D(cx - hw, cy - hd, cz + hh, vp)
            Dim p5 = Project3D(cx + hw, cy - hd, cz + hh, vp)
            Dim p6 = Project3D(cx + hw, cy + hd, cz + hh, vp)
            Dim p7 = Project3D(cx - hw, cy + hd, cz + hh, vp)

            Using pen = MakePen()
                ' Unterseite
                g.DrawLine(pen, p0, p1) : g.DrawLine(pen, p1, p2)
                g.DrawLine(pen, p2, p3) : g.DrawLine(pen, p3, p0)
                ' Oberseite
                g.DrawLine(pen, p4, p5) : g.DrawLine(pen, p5, p6)
                g.DrawLine(pen, p6, p7) : g.DrawLine(pen, p7, p4)
                ' Vertikale Kanten
                g.DrawLine(pen, p0, p4) : g.DrawLine(pen, p1, p5)
                g.DrawLine(pen, p2, p6) : g.DrawLine(pen, p3, p7)
            End Using
        End Sub

        ''' <summary>
        ''' Tests only the X/Y rectangle grown by the tolerance on every side, and Z is ignored.
        ''' Example: centre (0,0), width 10, depth 4 and tolerance 1 accept x from -6 to 6 and y
        ''' from -3 to 3.
        ''' </summary>
        Public Overrides Function HitTest(worldPt As PointF, tolerance As Double) As Boolean
            Dim hw As Single = CSng(Width / 2)
            Dim hd As Single = CSng(Depth / 2)
            Dim r As New RectangleF(CSng(CenterX) - hw - CSng(tolerance),
                                    CSng(CenterY) - hd - CSng(tolerance),
                                    CSng(Width) + CSng(tolerance) * 2,
                                    CSng(Depth) + CSng(tolerance) * 2)
            Return r.Contains(worldPt)
        End Function

        ''' <summary>
        ''' The footprint without tolerance; Height does not enter the 2D box.
        ''' </summary>
        Public Overrides Function GetBoundingBox() As RectangleF?
            Dim hw As Single = CSng(Width / 2)
            Dim hd As Single = CSng(Depth / 2)
            Return New RectangleF(CSng(CenterX) - hw, CSng(CenterY) - hd, CSng(Width), CSng(Depth))
        End Function

        ''' <summary>
        ''' Symmetric about CenterZ, matching the corner heights used in Draw and CollectFaces.
        ''' </summary>
        Public Overrides Function GetZRange() As (Double, Double)?
            Dim hh As Double = Height / 2
            Return (CenterZ - hh, CenterZ + hh)
        End Function

        Friend Overrides Sub CollectFaces(faces As List(Of FaceInfo),
            vp As Drawing.Viewport, vp3D As Drawing.Viewport3D)
            ' The fill colour falls back to EntityColor when no material colour is set, while the
            ' edge colour stays EntityColor.
            Dim fc As Color = If(MaterialColor <> Color.Empty, MaterialColor, EntityColor)
            Dim wc As Color = EntityColor
            Dim hw = Width / 2, hd = Depth / 2, hh = Height / 2
            ' The six faces follow in the order bottom (z-), top (z+), front (y-), back (y+), left
            ' (x-), right (x+). Bottom and top list their corners in opposite turning directions
            ' as seen from above, so reordering corners changes the direction in which
            ' AddFaceFromWorld receives that face.
            Dim cx = CenterX, cy = CenterY, cz = CenterZ
            ' 6 Quad-Flächen
            Renderer3D.AddFaceFromWorld(faces,
                {cx - hw, cx + hw, cx + hw, cx - hw}, {cy - hd, cy - hd, cy + hd, cy + hd},
                {cz - hh, cz - hh, cz - hh, cz - hh}, fc, wc, vp, vp3D, Nothing, MaterialSpecular, MaterialShininess)
            Renderer3D.AddFaceFromWorld(faces,
                {cx - hw, cx - hw, cx + hw, cx + hw}, {cy - hd, cy + hd, cy + hd, cy - hd},
                {cz + hh, cz + hh, cz + hh, cz + hh}, fc, wc, vp, vp3D, Nothing, MaterialSpecular, MaterialShininess)
            Renderer3D.AddFaceFromWorld(faces,
                {cx - hw, cx + hw, cx + hw, cx - hw}, {cy - hd, cy - hd, cy - hd, cy - hd},
                {cz - hh, cz - hh, cz + hh, cz + hh}, fc, wc, vp, vp3D, Nothing, MaterialSpecular, MaterialShininess)
            Renderer3D.AddFaceFromWorld(faces,
                {cx - hw, cx - hw, cx + hw, cx + hw}, {cy + hd, cy + hd, cy + hd, cy + hd},
                {cz - hh, cz + hh, cz + hh, cz - hh}, fc, wc, vp, vp3D, Nothing, MaterialSpecular, MaterialShininess)
            Renderer3D.AddFaceFromWorld(faces,
                {cx - hw, cx - hw, cx - hw, cx - hw}, {cy - hd, cy + hd, cy + hd, cy - hd},
                {cz - hh, cz - hh, cz + hh, cz + hh}, fc, wc, vp, vp3D, Nothing, MaterialSpecular, MaterialShininess)
            Renderer3D.AddFaceFromWorld(faces,
                {cx + hw, cx + hw, cx + hw, cx + hw}, {cy - hd, cy - hd, cy + hd, cy + hd},
                {cz - hh, cz + hh, cz + hh, cz - hh}, fc, wc, vp, vp3D, Nothing, MaterialSpecular, MaterialShininess)
        End Sub

        ''' <summary>
        ''' Rebuilds the box from its current geometry, then copies layer, colour, handle and
        ''' material, so the copy carries the same Handle as the original.
        ''' </summary>
        Public Overrides Function Clone() As EntityBase
            Return New BoxEntity3D(CenterX, CenterY, CenterZ, Width, Depth, Height) With {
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
