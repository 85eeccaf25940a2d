' Draws and edits a CAD dimension annotation of four kinds: aligned, linear (horizontal or
' vertical), angular and diameter, all defined by up to three world points (mm). Draw picks a
' routine from DimType. Each routine first builds world geometry through the shared helpers
' GetOffsetDimLine, GetDirectionsP1P2, GetDiameterEnds or GetAngularGeometry, then maps it to the
' screen through the Viewport. HitTest and GetBoundingBox call the same helpers, so picking and
' extents follow the drawn lines. Move, Rotate and Scale change the three points, and Scale also
' resizes the offset, text and arrow sizes.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports MiniCAD.Drawing

Namespace MiniCAD.Entities
    ''' <summary>
    ''' Entità DIMENSION — tre sottotipi:
    '''   ALIGNED:  quota lineare obliqua — Point1/2 = estremi, Offset = distanza linea quota
    '''   LINEAR:   quota orizzontale/verticale — Point1/2 = estremi, Offset = distanza, LinearIsHorizontal
    '''   ANGULAR:  angolo tra due segmenti — vertice=Point1, estremi=Point2/Point3, Offset=raggio
    '''            AngularReflex: True → misura angolo riflesso (> 180°, trattino sul lato grande)
    ''' </summary>
    Public Class DimensionEntity
        Inherits EntityBase

        ''' <summary>Punti di misurazione (mondo mm, Y-up)</summary>
        Public Property Point1 As PointF    ' estremo 1 o vertice angolo
        Public Property Point2 As PointF    ' estremo 2 o primo estremo segmento
        Public Property Point3 As PointF    ' secondo estremo segmento (solo ANGULAR)

        ''' <summary>Geometrie quota</summary>
        Public Property DimType As DimensionType = DimensionType.Allineata
        ''' <summary>
        ''' Signed: GetOffsetDimLine adds it along the perpendicular, and DrawExtAndDimLine takes
        ''' its sign to choose the side of the gap and overshoot.
        ''' </summary>
        Public Property Offset As Double = 10.0        ' distanza linea quota dal bordine (mm)
        Public Property LinearIsHorizontal As Boolean = True  ' LINEAR: True=orizzontale, False=verticale
        ''' <summary>
        ''' Read only by GetAngularGeometry, where it swaps the arc to the complement of the convex
        ''' angle.
        ''' </summary>
        Public Property AngularReflex As Boolean = False  ' ANGULAR: True=riflesso(>180°), False=convesso

        ''' <summary>Aspetto testo</summary>
        Public Property TextHeight As Double = 2.5      ' altezza testo mm
        Public Property FontFamily As String = "Arial"
        Public Property FontBold As Boolean = False
        Public Property FontItalic As Boolean = False
        ''' <summary>
        ''' Kept as packed ARGB integers and rebuilt with Color.FromArgb at draw time; they are used
        ''' only when the entity is neither selected nor hovered.
        ''' </summary>
        Public Property TextColorArgb As Integer = Color.White.ToArgb()
        Public Property LineColorArgb As Integer = Color.White.ToArgb()

        ''' <summary>Geometria frecce e linee di estensione</summary>
        Public Property ArrowSize As Double = 2.0     ' lunghezza freccia (mm)
        ''' <summary>
        ''' Both sizes are added along the perpendicular on the dimension-line side: the gap away
        ''' from the measured point, the overshoot past the dimension line.
        ''' </summary>
        Public Property ExtLineGap As Double = 1.0     ' gap tra bordine e inizio linea est.
        Public Property ExtLineOvershoot As Double = 1.5  ' debordo linea est. oltre linea quota

        ''' <summary>Costruttori</summary>
        Public Sub New(p1 As PointF, p2 As PointF, offset As Double)
            ' DimType stays at its default Allineata, so callers that want Lineare or Diametro set
            ' it after construction, as Clone does.
            Point1 = p1 : Point2 = p2 : Me.Offset = offset
        End Sub

        ''' <summary>
        ''' Offset keeps its default 10, which GetAngularGeometry uses as the arc radius (never
        ''' below 3).
        ''' </summary>
        Public Sub New(p1 As PointF, p2 As PointF, p3 As PointF)
            Point1 = p1 : Point2 = p2 : Point3 = p3
            DimType = DimensionType.Angolare
        End Sub

        Public Overrides Function EntityType() As String
            Return "DIMENSION"
        End Function

        ''' <summary>
        ''' Verifica se il punto posizionale (screen) cade nella regione riflessa dell'angolo P1→P2 con vertice P1.
        ''' True = regione riflessa (lato opposto alla bisettrice convessa). Y screen va invertita (Y giù).
        ''' </summary>
        Public Shared Function IsAngularReflexSide(p1 As PointF, p2 As PointF, p3 As PointF, posPt As PointF) As Boolean
            ' Y is negated before Atan2 so angles grow counter-clockwise on a Y-down screen.
            Dim ang1 As Double = Math.Atan2(-(p2.Y - p1.Y), p2.X - p1.X)
            Dim ang2 As Double = Math.Atan2(-(p3.Y - p1.Y), p3.X - p1.X)
            ' Unwraps ang2 to at least ang1, so ang2-ang1 lies in [0, 2π).
            While ang2 < ang1 : ang2 += 2 * Math.PI : End While
            ' Garantisce ang1 = arco corto convesso (differenza < 180°)
            If ang2 - ang1 > Math.PI Then
                Dim tmp = ang1
                ang1 = ang2
                ang2 = tmp + 2 * Math.PI
            End If
            ' posAng is brought into [ang1, ang1+2π) so one range test covers the arc. Example
            ' with arc [270°,360°]: a position at 315° is inside (False), and one at 90° becomes
            ' 450°, outside (True).
            Dim posAng As Double = Math.Atan2(-(posPt.Y - p1.Y), posPt.X - p1.X)
            While posAng < ang1 : posAng += 2 * Math.PI : End While
            While posAng >= ang1 + 2 * Math.PI : posAng -= 2 * Math.PI : End While
            ' Regione convessa → non riflessa quando la posizione sta nell'arco [ang1, ang2]
            Return Not (posAng >= ang1 AndAlso posAng <= ang2)
        End Function

        ''' <summary>
        ''' Disegna la quota in base a DimType.
        ''' Angoli calcolati in coordinate schermo per coerenza col viewport.
        ''' </summary>
        Public Overrides Sub Draw(g As Graphics, vp As Viewport)
            ' Hidden entities draw nothing. A DimType outside the four cases also draws nothing.
            If Not IsVisible Then Return
            Select Case DimType
                Case DimensionType.Allineata : DrawAligned(g, vp)
                Case DimensionType.Lineare : DrawLinear(g, vp)
                Case DimensionType.Angolare : DrawAngular(g, vp)
                Case DimensionType.Diametro : DrawDiameter(g, vp)
            End Select
        End Sub

        ''' <summary>Disegna quota allineata: linea inclinata tra due punti.</summary>
        Private Sub DrawAligned(g As Graphics, vp As Viewport)
            Dim dc As Color = LineDrawColor()
            Dim unitDir, unitPerp As PointF
            ' unitPerp is not used for the line position, which GetOffsetDimLine recomputes. Here
            ' it only aims the extension lines.
            GetDirectionsP1P2(unitDir, unitPerp)
            Dim off As Single = CSng(Offset)
            Dim dimStart, dimEnd As PointF
            GetOffsetDimLine(dimStart, dimEnd)
            DrawExtAndDimLine(g, vp, dc, Point1, Point2, dimStart, dimEnd, unitPerp, off)
            ' DrawArrow puts the tip at the given point and the body along the given direction, so
            ' both arrows point outward, each with its body on the dimension line.
            DrawArrow(g, vp, dimStart, unitDir, dc)
            DrawArrow(g, vp, dimEnd, New PointF(-unitDir.X, -unitDir.Y), dc)
            Dim mid As New PointF((dimStart.X + dimEnd.X) / 2.0F, (dimStart.Y + dimEnd.Y) / 2.0!)
            ' The text shows the true P1–P2 distance, placed at the midpoint of the offset line
            ' and rotated parallel to it.
            DrawDimText(g, vp, mid, unitDir, FormatLength(Dist(Point1, Point2)))
        End Sub

        ''' <summary>Disegna quota lineare: orizzontale o verticale.</summary>
        Private Sub DrawLinear(g As Graphics, vp As Viewport)
            Dim dc As Color = LineDrawColor()
            Dim unitDir As PointF
            Dim unitPerp As PointF
            ' These perpendiculars point toward lower Y or X, the side where GetOffsetDimLine
            ' places the line for a positive Offset, so extension lines reach it.
            If LinearIsHorizontal Then
                unitDir = New PointF(1.0!, 0.0!)
                unitPerp = New PointF(0.0!, -1.0!)
            Else
                unitDir = New PointF(0.0!, 1.0!)
                unitPerp = New PointF(-1.0!, 0.0!)
            End If
            Dim off As Single = CSng(Offset)
            Dim dimStart, dimEnd As PointF
            GetOffsetDimLine(dimStart, dimEnd)
            DrawExtAndDimLine(g, vp, dc, Point1, Point2, dimStart, dimEnd, unitPerp, off)
            DrawArrow(g, vp, dimStart, unitDir, dc)
            DrawArrow(g, vp, dimEnd, New PointF(-unitDir.X, -unitDir.Y), dc)
            Dim mid As New PointF(CSng((dimStart.X + dimEnd.X) / 2.0!), CSng((dimStart.Y + dimEnd.Y) / 2.0!))
            ' Only the projected difference is measured. Example: P1(0,0), P2(30,20), horizontal,
            ' Offset 10 gives a line from (0,-10) to (30,-10) labelled 30.00 in mm units. Vertical
            ' gives x=-10 and 20.00.
            Dim dist As Double = If(LinearIsHorizontal,
                                    Math.Abs(Point2.X - Point1.X),
                                    Math.Abs(Point2.Y - Point1.Y))
            DrawDimText(g, vp, mid, unitDir, FormatLength(dist))
        End Sub

        ''' <summary>Disegna quota angolare: due segmenti dal vertice + valore angolo.
        ''' Costruisce un ArcEntity interno per disegnare l'arco tra i due bracci.
        ''' </summary>
        Private Sub DrawAngular(g As Graphics, vp As Viewport)
            Dim dc As Color = LineDrawColor()
            Dim center, textWorldPos As PointF
            Dim radius, sDeg, eDeg, sweepDeg As Double
            GetAngularGeometry(center, radius, sDeg, eDeg, sweepDeg, textWorldPos)
            ' The arms are drawn at full length from the vertex to Point2 and Point3, not clipped
            ' to the arc.
            Dim v As PointF = vp.WorldToScreen(Point1)
            Using pen = MakePen(dc)
                g.DrawLine(pen, v, vp.WorldToScreen(Point2))
                g.DrawLine(pen, v, vp.WorldToScreen(Point3))
            End Using
            Dim rPx As Double = vp.WorldLenToScreen(radius)
            ' The arc is skipped when its screen radius is 3 px or less, so it is not drawn as a
            ' blob when zoomed far out.
            If rPx > 3.0 Then
                Dim arc As New ArcEntity(center, radius, sDeg, eDeg) With {.EntityColor = dc}
                arc.Draw(g, vp)
            End If
            ' The angle is shown horizontally with one decimal in degrees, and FormatLength does
            ' not convert it.
            DrawDimText(g, vp, textWorldPos, New PointF(1.0!, 0.0!), String.Format("{0:F1}°", sweepDeg))
        End Sub

        ''' <summary>Calcola geometria angolare (centro, arco, testo) per DrawAngular.</summary>
        Friend Sub GetAngularGeometry(ByRef center As PointF, ByRef radius As Double,
                                      ByRef startWorldDeg As Double, ByRef endWorldDeg As Double,
                                      ByRef sweepDeg As Double, ByRef textWorldPos As PointF)
            ' Same convex-arc normalisation as IsAngularReflexSide, so the side a user picked
            ' there matches what is drawn.
            Dim ang1 As Double = Math.Atan2(-(Point2.Y - Point1.Y), Point2.X - Point1.X)
            Dim ang2 As Double = Math.Atan2(-(Point3.Y - Point1.Y), Point3.X - Point1.X)
            While ang2 < ang1 : ang2 += 2 * Math.PI : End While
            If ang2 - ang1 > Math.PI Then
                Dim tmp = ang1
                ang1 = ang2
                ang2 = tmp + 2 * Math.PI
            End If
            ' Reflex swaps the ends a second time. The span becomes 2π minus the convex span: 90°
            ' becomes 270°.
            If AngularReflex Then
                Dim tmp = ang1
                ang1 = ang2
                ang2 = tmp + 2 * Math.PI
            End If
            ' The arc is measured with Y negated, so it is negated back, and start and end swap to
            ' keep the same span going counter-clockwise in the output frame.
            sweepDeg = (ang2 - ang1) * 180 / Math.PI
            center = Point1
            ' The radius has a floor of 3 mm, so a zero or negative Offset still gives a visible
            ' arc.
            radius = Math.Max(Offset, 3.0)
            startWorldDeg = NormalizeAngle(-ang2 * 180 / Math.PI)
            endWorldDeg = NormalizeAngle(-ang1 * 180 / Math.PI)
            ' The label sits on the bisector at 1.3×radius. Example: Offset 10 gives 13 mm from
            ' the vertex. The minus sign on Y undoes the earlier negation.
            Dim midAng As Double = (ang1 + ang2) / 2.0
            textWorldPos = New PointF(CSng(Point1.X + radius * 1.3 * Math.Cos(midAng)),
                                      CSng(Point1.Y - radius * 1.3 * Math.Sin(midAng)))
        End Sub

        ''' <summary>Disegna diametro: linea con doppia freccia + testo Ø.</summary>
        Private Sub DrawDiameter(g As Graphics, vp As Viewport)
            Dim dc As Color = LineDrawColor()
            ' Point1 is the centre and Point2 a point on the circle, so this distance is the
            ' radius and the label shows twice it.
            Dim radius As Double = Dist(Point1, Point2)
            Dim udx As Double = Point2.X - Point1.X
            Dim udy As Double = Point2.Y - Point1.Y
            Dim ul As Double = Math.Sqrt(udx * udx + udy * udy)
            ' Coincident points would give a zero division, so nothing is drawn.
            If ul < 1.0E-10 Then Return
            Dim ux As Single = CSng(udx / ul)
            Dim uy As Single = CSng(udy / ul)
            Dim near, far As PointF
            GetDiameterEnds(near, far)
            Using pen = MakePen(dc)
                g.DrawLine(pen, vp.WorldToScreen(near), vp.WorldToScreen(far))
            End Using
            ' Each tip sits at a line end, with its body outside the circle, so the arrows point
            ' inward at the rim.
            DrawArrow(g, vp, near, New PointF(-ux, -uy), dc)
            DrawArrow(g, vp, far, New PointF(ux, uy), dc)
            ' The text is placed at 40% of the radius from the centre along the direction to
            ' Point2.
            Dim mid As New PointF(CSng(Point1.X + ux * radius * 0.4!),
                                  CSng(Point1.Y + uy * radius * 0.4!))
            DrawDimText(g, vp, mid, New PointF(ux, uy), "Ø" & FormatLength(2.0 * radius))
        End Sub

        '══════════════════════════════════════════════════════════
        '  Helper privati di disegno
        '══════════════════════════════════════════════════════════

        ''' <summary>Linea di estensione + linea di quota per entrambe le estremità.</summary>
        Private Sub DrawExtAndDimLine(g As Graphics, vp As Viewport, c As Color,
                                      baseP1 As PointF, baseP2 As PointF,
                                      dimStart As PointF, dimEnd As PointF,
                                      unitPerp As PointF, off As Single)
            Dim gap As Single = CSng(ExtLineGap)
            Dim ov As Single = CSng(ExtLineOvershoot)
            ' Only the sign of the offset matters here. A negative Offset flips gap and overshoot
            ' so the extension lines still run from the measured points past the dimension line.
            Dim s As Single = If(off >= 0, 1.0!, -1.0!)
            Dim e1s As New PointF(baseP1.X + unitPerp.X * gap * s, baseP1.Y + unitPerp.Y * gap * s)
            Dim e1e As New PointF(dimStart.X + unitPerp.X * ov * s, dimStart.Y + unitPerp.Y * ov * s)
            Dim e2s As New PointF(baseP2.X + unitPerp.X * gap * s, baseP2.Y + unitPerp.Y * gap * s)
            Dim e2e As New PointF(dimEnd.X + unitPerp.X * ov * s, dimEnd.Y + unitPerp.Y * ov * s)
            Using pen = MakePen(c)
                g.DrawLine(pen, vp.WorldToScreen(e1s), vp.WorldToScreen(e1e))
                g.DrawLine(pen, vp.WorldToScreen(e2s), vp.WorldToScreen(e2e))
                ' The dimension line itself runs between the offset points, without any shortening
                ' for the arrows.
                g.DrawLine(pen, vp.WorldToScreen(dimStart), vp.WorldToScreen(dimEnd))
            End Using
        End Sub

        ''' <summary>Disegna punta di freccia (triangolo riempito).</summary>
        Private Sub DrawArrow(g As Graphics, vp As Viewport, tipWorld As PointF,
                               dirToward As PointF, c As Color)
            Dim len As Single = CSng(ArrowSize)
            ' base lies ArrowSize behind the tip along dirToward, and the two corners stand out
            ' from it by 0.3×len to either side. Example: ArrowSize 2 gives a triangle 2 mm long
            ' and 1.2 mm wide.
            Dim base As New PointF(tipWorld.X + dirToward.X * len, tipWorld.Y + dirToward.Y * len)
            Dim hw As Single = len * 0.3F
            Dim b1 As New PointF(base.X - dirToward.Y * hw, base.Y + dirToward.X * hw)
            Dim b2 As New PointF(base.X + dirToward.Y * hw, base.Y - dirToward.X * hw)
            Using br = New SolidBrush(PrintColor(c))
                g.FillPolygon(br, New PointF() {vp.WorldToScreen(tipWorld),
                                                vp.WorldToScreen(b1),
                                                vp.WorldToScreen(b2)})
            End Using
        End Sub

        ''' <summary>Disegna testo di quota con rotazione e mascheramento.</summary>
        Private Sub DrawDimText(g As Graphics, vp As Viewport, midWorld As PointF,
                                unitDir As PointF, text As String)
            ' Text colour takes selection first, then hover, then TextColorArgb, the same order as
            ' LineDrawColor.
            Dim textColor As Color = PrintColor(If(IsSelected, SelectionColor,
                                             If(IsHovered, HoverColor,
                                                Color.FromArgb(TextColorArgb))))
            Dim fSizePx As Single = CSng(vp.WorldLenToScreen(TextHeight))
            ' On screen, text under 5 px is skipped. When printing, the size has a minimum and the
            ' font unit becomes millimetres.
            If IsPrinting Then
                fSizePx = Math.Max(fSizePx, MinPrintFontSizeMm)
            Else
                If fSizePx < 5.0! Then Return
            End If
            Dim scrMid As PointF = vp.WorldToScreen(midWorld)
            ' The text direction is negated in Y to match the screen. Example: unitDir (0,1) gives
            ' -90°, reading bottom-to-top.
            Dim angDeg As Single = CSng(Math.Atan2(-unitDir.Y, unitDir.X) * 180.0 / Math.PI)
            Dim fStyle As FontStyle = FontStyle.Regular
            If FontBold Then fStyle = fStyle Or FontStyle.Bold
            If FontItalic Then fStyle = fStyle Or FontStyle.Italic
            ' Translate and rotate change g. Restore in Finally returns the caller's transform
            ' even if font creation or drawing throws.
            Dim old As GraphicsState = g.Save()
            Try
                Dim fUnit = If(IsPrinting, GraphicsUnit.Millimeter, GraphicsUnit.Pixel)
                g.TranslateTransform(scrMid.X, scrMid.Y)
                g.RotateTransform(angDeg)
                Using f As New Font(FontFamily, fSizePx, fStyle, fUnit)
                    Dim sz As SizeF = g.MeasureString(text, f)
                    ' In the rotated frame, negative Y is above the dimension line, so the text
                    ' sits its height plus 3 units above the line, centred on it.
                    Dim yOff As Single = -sz.Height - 3.0!
                    Dim bgRect As New RectangleF(-sz.Width / 2.0! - 1.0!, yOff - 1.0!,
                                                 sz.Width + 2.0!, sz.Height + 2.0!)
                    ' The dark semi-transparent box masks lines under the text on screen only.
                    ' Printed output has no box.
                    If Not IsPrinting Then
                        g.FillRectangle(New SolidBrush(Color.FromArgb(180, 30, 30, 40)), bgRect)
                    End If
                    Using br As New SolidBrush(textColor)
                        g.DrawString(text, f, br, -sz.Width / 2.0!, yOff)
                    End Using
                End Using
            Finally
                g.Restore(old)
            End Try
        End Sub

        '══════════════════════════════════════════════════════════
        '  Helper calcolo geometria
        '══════════════════════════════════════════════════════════

        ''' <summary>Calcola, in coordinate mondo (mm), gli estremi della linea di quota
        ''' parallela al segmento base P1→P2, spostata di Offset perpendicolarmente.</summary>
        Friend Sub GetOffsetDimLine(ByRef dimStart As PointF, ByRef dimEnd As PointF)
            ' Lineare ignores the segment direction: the line is set Offset below the lower Y
            ' (horizontal) or left of the lower X (vertical), with ends kept at each point's own X
            ' or Y.
            Dim off As Single = CSng(Offset)
            If DimType = DimensionType.Lineare Then
                If LinearIsHorizontal Then
                    Dim y As Single = CSng(Math.Min(Point1.Y, Point2.Y)) - off
                    dimStart = New PointF(Point1.X, y) : dimEnd = New PointF(Point2.X, y)
                Else
                    Dim x As Single = CSng(Math.Min(Point1.X, Point2.X)) - off
                    dimStart = New PointF(x, Point1.Y) : dimEnd = New PointF(x, Point2.Y)
                End If
            Else
                Dim unitDir, unitPerp As PointF
                ' Other types shift both ends along the left-hand normal of P1→P2. Example:
                ' P1(0,0), P2(10,0), Offset 10 gives (0,10)–(10,10).
                GetDirectionsP1P2(unitDir, unitPerp)
                dimStart = New PointF(Point1.X + unitPerp.X * off, Point1.Y + unitPerp.Y * off)
                dimEnd = New PointF(Point2.X + unitPerp.X * off, Point2.Y + unitPerp.Y * off)
            End If
        End Sub

        ''' <summary>Estremi visivi della linea di quota diametrica.</summary>
        Friend Sub GetDiameterEnds(ByRef near As PointF, ByRef far As PointF)
            Dim radius As Double = Dist(Point1, Point2)
            Dim udx As Double = Point2.X - Point1.X
            Dim udy As Double = Point2.Y - Point1.Y
            Dim ul As Double = Math.Sqrt(udx * udx + udy * udy)
            ' With coincident points both ends collapse onto Point1. DrawDiameter already returns
            ' early for that case.
            If ul < 1.0E-10 Then
                near = Point1 : far = Point1 : Return
            End If
            Dim ux As Single = CSng(udx / ul)
            Dim uy As Single = CSng(udy / ul)
            ' The ends are the centre ± radius along the unit direction, spanning the full
            ' diameter through Point2's direction.
            near = New PointF(CSng(Point1.X - ux * radius), CSng(Point1.Y - uy * radius))
            far = New PointF(CSng(Point1.X + ux * radius), CSng(Point1.Y + uy * radius))
        End Sub

        ''' <summary>Vettori direzione e perpendicolare unitari per la retta P1→P2.</summary>
        Friend Sub GetDirectionsP1P2(ByRef unitDir As PointF, ByRef unitPerp As PointF)
            Dim dx As Double = Point2.X - Point1.X
            Dim dy As Double = Point2.Y - Point1.Y
            Dim len As Double = Math.Sqrt(dx * dx + dy * dy)
            ' Coincident points get a fixed frame (X axis, Y normal) instead of NaN from a zero
            ' division.
            If len < 1.0E-10 Then
                unitDir = New PointF(1.0!, 0.0!)
                unitPerp = New PointF(0.0!, 1.0!)
            Else
                unitDir = New PointF(CSng(dx / len), CSng(dy / len))
                ' (-dy, dx) is the direction turned 90° counter-clockwise in Y-up world
                ' coordinates.
                unitPerp = New PointF(CSng(-dy / len), CSng(dx / len))
            End If
        End Sub

        ''' <summary>Colore della linea (non testo) per stato corrente.</summary>
        Private Function LineDrawColor() As Color
            ' Selection wins over hover. The custom LineColorArgb applies only when neither is
            ' set, and the same colour is used for arrows and the angular arc.
            Return If(IsSelected, SelectionColor,
                   If(IsHovered, HoverColor, Color.FromArgb(LineColorArgb)))
        End Function

        Private Shared Function Dist(a As PointF, b As PointF) As Double
            Dim dx As Double = b.X - a.X
            Dim dy As Double = b.Y - a.Y
            Return Math.Sqrt(dx * dx + dy * dy)
        End Function

        Private Shared Function FormatLength(mmValue As Double) As String
            ' The value is stored in mm and turned into the current drawing units, with two
            ' decimals and no unit suffix.
            Dim u As DrawingUnits = DrawingUnitsContext.Current
            Dim displayed As Double = UnitsSystem.FromInternalMm(mmValue, u)
            Return String.Format("{0:F2}", displayed)
        End Function

        ' ─────────────────────────────────────────────────────────────────────────
        '  Distanza misurata (mondo mm)
        ' ─────────────────────────────────────────────────────────────────────────
        Public ReadOnly Property MeasuredLength As Double
            Get
                ' Always the straight P1–P2 distance, whatever DimType is. For Lineare it can
                ' differ from the projected value shown, and for Diametro it is the radius.
                Return Dist(Point1, Point2)
            End Get
        End Property

        '══════════════════════════════════════════════════════════
        '  HitTest / BoundingBox / OsnapPoints / Trasformazioni
        '══════════════════════════════════════════════════════════

        Public Overrides Function HitTest(worldPt As PointF, tolerance As Double) As Boolean
            ' Aligned, linear and diameter types are picked along their drawn dimension line, not
            ' along the extension lines or the text.
            Select Case DimType
                Case DimensionType.Allineata, DimensionType.Lineare
                    Dim dimStart, dimEnd As PointF
                    GetOffsetDimLine(dimStart, dimEnd)
                    Return DistanceToSegment(worldPt, dimStart, dimEnd) <= tolerance
                Case DimensionType.Angolare
                    ' An angular dimension is picked only near its vertex, inside four times the
                    ' tolerance, not along the arms or arc.
                    Return Dist(worldPt, Point1) < tolerance * 4.0
                Case DimensionType.Diametro
                    Dim dNear, dFar As PointF
                    GetDiameterEnds(dNear, dFar)
                    Return DistanceToSegment(worldPt, dNear, dFar) <= tolerance
            End Select
            Return False
        End Function

        Public Overrides Function GetBoundingBox() As RectangleF?
            ' Point1 and Point2 are always included. The text and the angular arc are not part of
            ' the box.
            Dim pts As New List(Of PointF) From {Point1, Point2}
            Select Case DimType
                Case DimensionType.Angolare
                    pts.Add(Point3)
                Case DimensionType.Allineata, DimensionType.Lineare
                    Dim ds, de As PointF
                    GetOffsetDimLine(ds, de) : pts.Add(ds) : pts.Add(de)
                Case DimensionType.Diametro
                    Dim dn, df As PointF
                    GetDiameterEnds(dn, df) : pts.Add(dn) : pts.Add(df)
            End Select
            ' Min and max are taken over the collected points. A box can have zero width or height
            ' when they line up.
            Dim minX As Single = pts.Min(Function(p) p.X)
            Dim minY As Single = pts.Min(Function(p) p.Y)
            Dim maxX As Single = pts.Max(Function(p) p.X)
            Dim maxY As Single = pts.Max(Function(p) p.Y)
            Return New RectangleF(minX, minY, maxX - minX, maxY - minY)
        End Function

        Public Overrides Function GetOsnapPoints() As List(Of OsnapPoint)
            Dim pts As New List(Of OsnapPoint)
            ' Point1 and Point2 are both offered as end points for every type, including the
            ' diameter centre.
            pts.Add(New OsnapPoint(OsnapType.EndPoint, Point1, Nothing))
            pts.Add(New OsnapPoint(OsnapType.EndPoint, Point2, Nothing))
            If DimType = DimensionType.Angolare Then
                pts.Add(New OsnapPoint(OsnapType.EndPoint, Point3, Nothing))
            End If
            Return pts
        End Function

        Public Overrides Sub Move(dx As Double, dy As Double)
            ' Point3 is shifted too, even when unused, so it stays consistent if DimType later
            ' becomes Angolare.
            Point1 = New PointF(CSng(Point1.X + dx), CSng(Point1.Y + dy))
            Point2 = New PointF(CSng(Point2.X + dx), CSng(Point2.Y + dy))
            Point3 = New PointF(CSng(Point3.X + dx), CSng(Point3.Y + dy))
        End Sub

        Public Overrides Sub Rotate(pivot As PointF, angleDeg As Double)
            ' Offset and LinearIsHorizontal are left unchanged. Rotation keeps the perpendicular
            ' distance, and a linear dimension keeps its axis.
            Point1 = RotatePoint(Point1, pivot, angleDeg)
            Point2 = RotatePoint(Point2, pivot, angleDeg)
            Point3 = RotatePoint(Point3, pivot, angleDeg)
        End Sub

        Public Overrides Sub Scale(pivot As PointF, factor As Double)
            Point1 = ScalePoint(Point1, pivot, factor)
            Point2 = ScalePoint(Point2, pivot, factor)
            Point3 = ScalePoint(Point3, pivot, factor)
            ' Offset takes the signed factor, so a negative factor moves the line to the other
            ' side. Sizes take the absolute value to stay positive. Example: factor -2 gives
            ' Offset 10 → -20 and TextHeight 2.5 → 5.
            Offset *= factor
            TextHeight *= Math.Abs(factor)
            ArrowSize *= Math.Abs(factor)
            ExtLineGap *= Math.Abs(factor)
            ExtLineOvershoot *= Math.Abs(factor)
        End Sub

        Public Overrides Function Clone() As EntityBase
            ' The three-argument constructor sets DimType to Allineata, so DimType is copied in
            ' the initializer. Handle, layer and material values are copied as well. IsVisible,
            ' IsSelected and IsHovered are not among the copied members.
            Return New DimensionEntity(Point1, Point2, Offset) With {
                .Point3 = Point3, .Handle = Handle, .Layer = Layer,
                .EntityColor = EntityColor, .DimType = DimType,
                .LinearIsHorizontal = LinearIsHorizontal,
                .AngularReflex = AngularReflex,
                .TextHeight = TextHeight, .FontFamily = FontFamily,
                .FontBold = FontBold, .FontItalic = FontItalic,
                .TextColorArgb = TextColorArgb, .LineColorArgb = LineColorArgb,
                .ArrowSize = ArrowSize, .ExtLineGap = ExtLineGap,
                .ExtLineOvershoot = ExtLineOvershoot,
                .MaterialColor = MaterialColor,
                .MaterialSpecular = MaterialSpecular, .MaterialShininess = MaterialShininess
            }
        End Function

    End Class

End Namespace
