' Draws one of a fixed set of line-art icons into a 40×40 coordinate area on a caller-supplied
' Graphics, choosing the drawing by an exact string key. The single shared routine builds one main
' pen, with round caps and joins, from the optional colour or a light grey default, and each case
' draws outlines with it. Most cases also create thinner pens or brushes from p.Color, so a passed
' colour reaches them too, but several use hard-coded greys or colours whatever is passed. Every
' pen, brush and font is disposed before the routine returns; the Graphics object and its
' transform stay the caller's to manage.
Imports System.Drawing.Drawing2D
Namespace MiniCAD.Forms
Partial Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' Disegna l'icona SVG-style 40×40 per l'elemento di tipo indicato.
    ''' Lo stile coerente con il resto della UI: doppio tratto (sfondo scuro + accento bianco).
    ''' </summary>
    Friend Shared Sub DrawEntityIcon(g As Graphics, entityType As String,
                                     Optional strokeColor As Color? = Nothing)
        ' Colore predefinito: bianco-grigio coerente con la UI; viene sostituito dal layer per le entità
        Dim strokeC = If(strokeColor, Color.FromArgb(210, 210, 225))
        ' Main 2-pixel pen shared by every case; it is disposed after the Select Case, so no case
        ' may keep a reference to it.
        Using p As New Pen(strokeC, 2.0F)
            p.EndCap = LineCap.Round
            p.StartCap = LineCap.Round
            p.LineJoin = LineJoin.Round
            ' A key that matches no case falls through and leaves the Graphics untouched without
            ' raising an error.
            Select Case entityType
                Case "Linea"
                    ' The diagonal runs from bottom-left to top-right because GDI+ y grows
                    ' downward; the arrowhead below is computed from these same two endpoints.
                    g.DrawLine(p, 6, 34, 34, 6)
                    ' Freccia punto finale — stile coerente con Tag 1 e Tag 2 delle quotazioni:
                    ' triangolo pieno senza gambette, con le stesse misure relative al quad (len=28, ap=4)
                    Dim ax As Single = 34 : Dim ay As Single = 6
                    ' Direction vector from the start (6,34) to the tip (34,6) of the line drawn
                    ' above; if either endpoint moves, this pair and ax/ay must move with it.
                    Dim dx As Single = 28.0F : Dim dy As Single = -28.0F
                    ' Length is sqrt(28²+28²) ≈ 39.6, so after the division below the unit
                    ' direction is about (0.707, -0.707).
                    Dim bl As Single = CSng(Math.Sqrt(dx * dx + dy * dy))
                    dx /= bl : dy /= bl
                    ' Perpendicular to the unit direction, scaled to a half-width of 4: here both
                    ' components come out at about 2.83.
                    Dim nxE As Single = -dy * 4.0F : Dim nyE As Single = dx * 4.0F
                    ' The arrowhead is filled with a fixed grey rather than strokeC, so it keeps
                    ' this tint even when a colour is passed.
                    Using b As New SolidBrush(Color.FromArgb(210, 210, 225))
                        ' Triangle with its tip at (34,6) and its base 9 units back along the
                        ' line, centred near (27.6,12.4); the base corners are that point ±
                        ' (2.83,2.83), about (30.5,15.2) and (24.8,9.5).
                        g.FillPolygon(b, New PointF() {
                            New PointF(ax, ay),
                            New PointF(ax - dx * 9 + nxE, ay - dy * 9 + nyE),
                            New PointF(ax - dx * 9 - nxE, ay - dy * 9 - nyE)})
                    End Using
                Case "Cerchio"
                    ' Bounding box 5..35 on both axes gives a circle centred at (20,20) with
                    ' radius 15.
                    g.DrawEllipse(p, 5, 5, 30, 30)
                    Using bc As New SolidBrush(Color.FromArgb(210, 210, 225))
                        ' A 4×4 box starting at 18 centres the dot on (20,20), the circle's
                        ' centre.
                        g.FillEllipse(bc, 18, 18, 4, 4)
                    End Using
                Case "Arco"
                    ' GDI+ angles are in degrees, clockwise from the positive x-axis; starting at
                    ' 210 and sweeping 120 to 330 draws the upper part of an ellipse centred at
                    ' (20,23) with radius 15.
                    g.DrawArc(p, 5, 8, 30, 30, 210, 120)
                    ' Two short vertical ticks under the arc at x 8.5 and 31.5; CSng converts the
                    ' literals to Single for the floating-point overload.
                    g.DrawLine(p, CSng(8.5), 30, CSng(8.5), 35)
                    g.DrawLine(p, CSng(31.5), 30, CSng(31.5), 35)
                Case "Polinea"
                    ' Polilinea tradizionale (LWPOLYLINE): segmenti con punti vertici + lati aperti
                    Dim pts() As PointF = New PointF() {
                        New PointF(5, 32), New PointF(14, 14), New PointF(26, 24), New PointF(35, 8)
                    }
                    ' DrawLines leaves the path open, unlike DrawPolygon, so the last vertex does
                    ' not join the first.
                    g.DrawLines(p, pts)
                    ' Markerini tondi ai vertici per remarcare la natura polilinea
                    Using bp As New SolidBrush(Color.FromArgb(210, 210, 225))
                        For Each vp As PointF In pts
                            ' Shifting by -2 centres each 4×4 marker on its vertex; the markers
                            ' come from the same pts array as the segments, so they stay aligned
                            ' if the vertices change.
                            g.FillEllipse(bp, vp.X - 2, vp.Y - 2, 4, 4)
                        Next
                    End Using
                Case "Rettangolo"
                    ' 32×20 outline from (4,10) to (36,30).
                    g.DrawRectangle(p, 4, 10, 32, 20)
                    ' Angolo interno sottile
                    Using pInset As New Pen(Color.FromArgb(140, 140, 155), 1.0F)
                        ' Thin, darker strokes over the top-left corner, 7 units along each edge
                        ' from (4,10).
                        g.DrawLine(pInset, 4, 10, 11, 10)
                        g.DrawLine(pInset, 4, 10, 4, 17)
                    End Using
                Case "Poligono"
                    ' The vertex array is sized from n, so changing n alone yields a different
                    ' regular polygon.
                    Dim n As Integer = 6
                    Dim pcx As Single = 20 : Dim pcy As Single = 20 : Dim pr As Single = 15
                    Dim ppts(n - 1) As PointF
                    For ik As Integer = 0 To n - 1
                        ' Starting at -π/2 puts the first vertex straight up in y-down
                        ' coordinates, at (20,5); each further vertex is 2π/6 = 60° on.
                        Dim a As Double = -Math.PI / 2 + ik * 2 * Math.PI / n
                        ppts(ik) = New PointF(pcx + pr * CSng(Math.Cos(a)), pcy + pr * CSng(Math.Sin(a)))
                    Next
                    g.DrawPolygon(p, ppts)
                Case "Testo"
                    ' GraphicsUnit.Pixel ties the glyph height to the same units as the 40-unit
                    ' box instead of to points.
                    Using f As New Font("Arial", 24, FontStyle.Bold, GraphicsUnit.Pixel)
                        Using sf As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                            ' "A" centrata nel riquadro
                            Using bt As New SolidBrush(Color.FromArgb(210, 210, 225))
                                ' The layout rectangle spans y 2..38, so centring both ways puts
                                ' the glyph's middle at (20,20); the text brush is a fixed grey,
                                ' not strokeC.
                                g.DrawString("A", f, bt, New RectangleF(0, 2, 40, 36), sf)
                            End Using
                        End Using
                    End Using
                    ' Sottolineatura a destra e tick verticale di chiusura del riquadro di testo
                    Using pTx As New Pen(Color.FromArgb(180, 180, 195), 1.5F)
                        ' Underline from x 28 to 36 at y 30, with a vertical tick at x 36 from 26
                        ' to 34 that crosses it at its right end.
                        g.DrawLine(pTx, 28, 30, 36, 30)
                        g.DrawLine(pTx, 36, 26, 36, 34)
                    End Using
                Case "Quota"
                    ' Dimension line at y 26 between x 6 and 34; the extension lines, arrowheads
                    ' and label below are all placed from these three values.
                    Dim dimY As Single = 26 : Dim dimX1 As Single = 6 : Dim dimX2 As Single = 34
                    g.DrawLine(p, dimX1, dimY, dimX2, dimY)
                    Using pe As New Pen(Color.FromArgb(170, 170, 190), 1.5F)
                        ' Extension lines run from y 18 to dimY+4 = 30, so they stop 4 units below
                        ' the dimension line.
                        g.DrawLine(pe, dimX1, 18, dimX1, dimY + 4)
                        g.DrawLine(pe, dimX2, 18, dimX2, dimY + 4)
                    End Using
                    Using b As New SolidBrush(Color.FromArgb(210, 210, 225))
                        ' Each arrowhead is 7 long and 6 wide, with its tip on an extension line
                        ' and pointing outward, left here and right on the next line.
                        g.FillPolygon(b, New PointF() {New PointF(dimX1, dimY), New PointF(dimX1 + 7, dimY - 3), New PointF(dimX1 + 7, dimY + 3)})
                        g.FillPolygon(b, New PointF() {New PointF(dimX2, dimY), New PointF(dimX2 - 7, dimY - 3), New PointF(dimX2 - 7, dimY + 3)})
                    End Using
                    Using f As New Font("Arial", 7, FontStyle.Regular, GraphicsUnit.Pixel)
                        Using sff As New StringFormat() With {.Alignment = StringAlignment.Center}
                            Using bt As New SolidBrush(Color.FromArgb(210, 210, 225))
                                ' Only horizontal alignment is set, so "mm" sits at the top of the
                                ' 10..20 band, centred over x 10..30 above the dimension line.
                                g.DrawString("mm", f, bt, New RectangleF(10, 10, 20, 10), sff)
                            End Using
                        End Using
                    End Using

                ' ── File ──────────────────────────────────────────────────────────────
                Case "Nuovo"
                    ' Page outline whose top-right corner is cut from (24,4) to (31,11).
                    Dim pts() As PointF = New PointF() {New PointF(9, 4), New PointF(24, 4), New PointF(31, 11), New PointF(31, 36), New PointF(9, 36)}
                    g.DrawPolygon(p, pts)
                    ' Fold of the cut corner: down from (24,4) to (24,11), then across to the
                    ' outline at (31,11).
                    g.DrawLine(p, 24, 4, 24, 11) : g.DrawLine(p, 24, 11, 31, 11)
                    Using pc As New Pen(Color.FromArgb(210, 210, 225), 1.8F)
                        ' Plus sign centred at (20,26) in the lower half of the page.
                        g.DrawLine(pc, 20, 22, 20, 30) : g.DrawLine(pc, 16, 26, 24, 26)
                    End Using
                Case "Apri"
                    ' Tab
                    g.DrawLine(p, 4, 13, 15, 13) : g.DrawLine(p, 15, 13, 18, 9)
                    g.DrawLine(p, 18, 9, 30, 9) : g.DrawLine(p, 30, 9, 30, 13)
                    ' Corpo cartella prospettico
                    Dim fc() As PointF = New PointF() {New PointF(4, 13), New PointF(34, 13), New PointF(31, 33), New PointF(2, 33)}
                    g.DrawPolygon(p, fc)
                Case "Salva"
                    ' Outer 30×32 body; the filled rectangle on the next line touches its top edge
                    ' at y 4.
                    g.DrawRectangle(p, 5, 4, 30, 32)
                    Using b As New SolidBrush(Color.FromArgb(210, 210, 225)) : g.FillRectangle(b, 11, 4, 14, 10) : End Using
                    g.DrawRectangle(p, 10, 21, 20, 15)
                    ' Thin vertical stroke inside the filled top rectangle, at x 25 from y 6 to
                    ' 12.
                    Using pd As New Pen(Color.FromArgb(140, 140, 155), 1.0F) : g.DrawLine(pd, 25, 6, 25, 12) : End Using
                Case "SalvaConNome"
                    ' Smaller copy of the "Salva" shape moved left to leave room for the pen at
                    ' the right.
                    g.DrawRectangle(p, 4, 8, 22, 24)
                    Using b As New SolidBrush(Color.FromArgb(210, 210, 225)) : g.FillRectangle(b, 8, 8, 11, 8) : End Using
                    g.DrawRectangle(p, 8, 22, 14, 10)
                    Using pp As New Pen(Color.FromArgb(210, 210, 225), 2.4F)
                        pp.StartCap = LineCap.Round : pp.EndCap = LineCap.Round
                        ' Thick stroke from (22,34) up to (32,24), where the filled quadrilateral
                        ' below starts.
                        g.DrawLine(pp, 22, 34, 32, 24)
                    End Using
                    Using b As New SolidBrush(Color.FromArgb(210, 210, 225))
                        ' The quadrilateral shares the point (32,24) with the stroke, so it reads
                        ' as the stroke's tip.
                        g.FillPolygon(b, New PointF() {New PointF(32, 24), New PointF(36, 20), New PointF(37, 24), New PointF(33, 28)})
                    End Using
                Case "Stampa"
                    ' Top sheet, body and bottom tray are drawn in that order; the body's top edge
                    ' (y 14) lines up with the bottom of the top sheet.
                    g.DrawRectangle(p, 11, 3, 18, 11)
                    Using pt As New Pen(Color.FromArgb(170, 170, 190), 1.2F)
                        g.DrawLine(pt, 14, 7, 26, 7) : g.DrawLine(pt, 14, 10, 26, 10)
                    End Using
                    ' Body from y 14 to 27; the tray below starts at y 25, so the two overlap by 2
                    ' units.
                    g.DrawRectangle(p, 5, 14, 30, 13)
                    Using b As New SolidBrush(Color.FromArgb(210, 210, 225)) : g.FillRectangle(b, 24, 18, 4, 3) : End Using
                    g.DrawRectangle(p, 10, 25, 20, 11)

                ' ── Zoom ──────────────────────────────────────────────────────────────
                Case "ZoomFit"
                    ' Lens centred at (15,15) with radius 9; the handle starts at (20,20), just
                    ' inside the lens rim.
                    g.DrawEllipse(p, 6, 6, 18, 18)
                    g.DrawLine(p, 20, 20, 30, 30)
                    Using pa As New Pen(Color.FromArgb(170, 170, 190), 1.6F)
                        pa.EndCap = LineCap.ArrowAnchor
                        ' ArrowAnchor caps put both arrowheads at the second point of each line,
                        ' pointing outward toward the top-left and top-right.
                        g.DrawLine(pa, 12, 15, 9, 12) : g.DrawLine(pa, 18, 9, 21, 12)
                    End Using
                Case "ZoomIn"
                    ' Lens centred at (17,15) with radius 11; the plus below uses that same
                    ' centre, 6 units each way.
                    g.DrawEllipse(p, 6, 4, 22, 22)
                    g.DrawLine(p, 22, 20, 34, 32)
                    Using pq As New Pen(Color.FromArgb(210, 210, 225), 1.8F)
                        g.DrawLine(pq, 17, 9, 17, 21) : g.DrawLine(pq, 11, 15, 23, 15)
                    End Using
                Case "ZoomOut"
                    g.DrawEllipse(p, 6, 4, 22, 22)
                    g.DrawLine(p, 22, 20, 34, 32)
                    Using pq As New Pen(Color.FromArgb(210, 210, 225), 1.8F)
                        ' Same lens and handle as "ZoomIn"; only the horizontal bar is drawn.
                        g.DrawLine(pq, 11, 15, 23, 15)
                    End Using

                ' ── Vista ─────────────────────────────────────────────────────────────
                Case "Snap"
                    ' Crosshair arms leave a gap between 15 and 25 on both axes around the centre
                    ' (20,20).
                    g.DrawLine(p, 20, 3, 20, 15) : g.DrawLine(p, 20, 25, 20, 37)
                    g.DrawLine(p, 3, 20, 15, 20) : g.DrawLine(p, 25, 20, 37, 20)
                    ' 16.5 + 7/2 = 20, so the filled square is centred in the gap; from this case
                    ' on most strokes use p.Color and follow a passed colour.
                    Using b As New SolidBrush(p.Color) : g.FillRectangle(b, 16.5F, 16.5F, 7, 7) : End Using
                Case "Griglia"
                    Using pg As New Pen(p.Color, 1.3F)
                        ' Three lines each way at 8, 20 and 32, 12 units apart, running from 4 to
                        ' 36.
                        g.DrawLine(pg, 8, 4, 8, 36) : g.DrawLine(pg, 20, 4, 20, 36) : g.DrawLine(pg, 32, 4, 32, 36)
                        g.DrawLine(pg, 4, 8, 36, 8) : g.DrawLine(pg, 4, 20, 36, 20) : g.DrawLine(pg, 4, 32, 36, 32)
                    End Using
                Case "Layers"
                    ' Diamond on top, followed by two open chevrons, each 8 units lower than the
                    ' one before.
                    Dim pts() As PointF = New PointF() {New PointF(20, 4), New PointF(35, 12), New PointF(20, 20), New PointF(5, 12)}
                    g.DrawPolygon(p, pts)
                    Using pl As New Pen(p.Color, 2.0F)
                        Dim l1() As PointF = New PointF() {New PointF(5, 20), New PointF(20, 28), New PointF(35, 20)}
                        g.DrawLines(pl, l1)
                        Dim l2() As PointF = New PointF() {New PointF(5, 28), New PointF(20, 36), New PointF(35, 28)}
                        g.DrawLines(pl, l2)
                    End Using

                ' ── Modifica ──────────────────────────────────────────────────────────
                Case "Selezione"
                    Dim pts() As PointF = New PointF() {New PointF(8, 4), New PointF(8, 31), New PointF(15, 25), New PointF(20, 35), New PointF(25, 32.5F), New PointF(19, 22.5F), New PointF(28, 20)}
                    ' The fill comes before the outline, so the outline is drawn over the filled
                    ' edge.
                    Using b As New SolidBrush(p.Color) : g.FillPolygon(b, pts) : End Using
                    g.DrawPolygon(p, pts)
                Case "Cancella"
                    ' Lid line at y 11, with a handle rising to y 6 between x 15 and 25.
                    g.DrawLine(p, 9, 11, 31, 11) : g.DrawLine(p, 15, 11, 15, 6) : g.DrawLine(p, 25, 11, 25, 6) : g.DrawLine(p, 15, 6, 25, 6)
                    ' Body narrows from 18 wide at y 11 to 14 wide at y 35; the inner strokes
                    ' below follow that taper.
                    Dim pts() As PointF = New PointF() {New PointF(11, 11), New PointF(29, 11), New PointF(27, 35), New PointF(13, 35)}
                    g.DrawPolygon(p, pts)
                    Using pl As New Pen(p.Color, 1.5F)
                        g.DrawLine(pl, 17, 15, 18, 31) : g.DrawLine(pl, 23, 15, 22, 31)
                    End Using
                Case "Sposta"
                    Using pa2 As New Pen(p.Color, 2.0F)
                        ' Both caps are arrows, so each of the two crossing lines gets a head at
                        ' both ends.
                        pa2.StartCap = LineCap.ArrowAnchor : pa2.EndCap = LineCap.ArrowAnchor
                        g.DrawLine(pa2, 6, 20, 34, 20) : g.DrawLine(pa2, 20, 6, 20, 34)
                    End Using
                Case "Copia"
                    ' Back square is thinner and drawn first, so the front square drawn next
                    ' overlaps it.
                    Using pl As New Pen(p.Color, 1.5F) : g.DrawRectangle(pl, 14, 5, 20, 20) : End Using
                    g.DrawRectangle(p, 6, 15, 20, 20)
                Case "Ruota"
                    ' Pen created outside the Using and then bound to it, so End Using still
                    ' disposes it; the same pattern recurs in the cases below.
                    Dim pra As New Pen(p.Color, 2.0F) : pra.EndCap = LineCap.ArrowAnchor
                    ' Arc from -40° sweeping 280° ends at 240°, leaving an 80° gap; the arrowhead
                    ' sits at the end angle.
                    Using pa2 As Pen = pra : g.DrawArc(pa2, 8, 8, 24, 24, -40, 280) : End Using
                    Using b As New SolidBrush(p.Color) : g.FillEllipse(b, 18.5F, 18.5F, 3, 3) : End Using
                Case "Scala"
                    ' Small square centred at (11,28); the large square on the next line is
                    ' centred at (17+9.5, 5+9.5) = (26.5,14.5).
                    Using pd As New Pen(p.Color, 1.5F) : g.DrawRectangle(pd, 5, 22, 12, 12) : End Using
                    g.DrawRectangle(p, 17, 5, 19, 19)
                    Dim pra As New Pen(p.Color, 2.0F) : pra.StartCap = LineCap.ArrowAnchor : pra.EndCap = LineCap.ArrowAnchor
                    ' The double arrow joins the two squares' centres.
                    Using pa2 As Pen = pra : g.DrawLine(pa2, 11, 28, 26.5F, 14.5F) : End Using
                Case "Stira"
                    ' Right edge slopes from (23,11) to (32,30), so the outline is not a
                    ' rectangle.
                    Dim pts() As PointF = New PointF() {New PointF(7, 11), New PointF(23, 11), New PointF(32, 30), New PointF(7, 30)}
                    g.DrawPolygon(p, pts)
                    Dim pra As New Pen(p.Color, 2.0F) : pra.EndCap = LineCap.ArrowAnchor
                    Using pa2 As Pen = pra : g.DrawLine(pa2, 25, 21, 35, 14) : End Using
                    ' Filled 6×6 square from (22,18) to (28,24) in a fixed grey, not p.Color,
                    ' overlapping the start of the arrow at (25,21).
                    Using b As New SolidBrush(Color.FromArgb(210, 210, 225)) : g.FillRectangle(b, 22, 18, 6, 6) : End Using
                Case "Specchia"
                    Dim pra As New Pen(p.Color, 1.3F) : pra.DashStyle = DashStyle.Dash
                    ' Dashed axis at x 20, the midline of the 40-unit box.
                    Using pd As Pen = pra : g.DrawLine(pd, 20, 3, 20, 37) : End Using
                    Dim sx() As PointF = New PointF() {New PointF(6, 10), New PointF(16, 10), New PointF(16, 16), New PointF(12, 16), New PointF(12, 30), New PointF(6, 30)}
                    ' Each point is its counterpart in sx reflected across x 20 (x' = 40 - x):
                    ' 6→34, 16→24, 12→28.
                    Dim dx() As PointF = New PointF() {New PointF(34, 10), New PointF(24, 10), New PointF(24, 16), New PointF(28, 16), New PointF(28, 30), New PointF(34, 30)}
                    g.DrawPolygon(p, sx) : g.DrawPolygon(p, dx)

                Case "Offset"
                    ' Solid inner square 12..26, then a dashed outer square 5..33 drawn around it.
                    g.DrawRectangle(p, 12, 12, 14, 14)
                    Dim pra As New Pen(p.Color, 1.3F) : pra.DashStyle = DashStyle.Dash
                    Using pd As Pen = pra : g.DrawRectangle(pd, 5, 5, 28, 28) : End Using
                    ' Freccia distanziatrice puntata tra i due rettangoli (offset)
                    Dim praO As New Pen(p.Color, 1.6F) : praO.EndCap = LineCap.ArrowAnchor
                    ' Arrow starts at the inner square's top-right corner (26,12) and points
                    ' outward toward the dashed square's corner.
                    Using pa2 As Pen = praO : g.DrawLine(pa2, 26, 12, 32, 6) : End Using
                Case "Raccordo"
                    ' Vertical and horizontal lines end at (6,16) and (16,6), short of the corner
                    ' they would meet at.
                    g.DrawLine(p, 6, 16, 6, 34)
                    g.DrawLine(p, 16, 6, 34, 6)
                    ' Box 6..26 gives an arc centred at (16,16) with radius 10; from 180° it
                    ' starts at (6,16) and at 270° ends at (16,6), the exact line endpoints, so
                    ' the arc turns one line smoothly into the other.
                    g.DrawArc(p, 6, 6, 20, 20, 180, 90)
                Case "OcchioVista"
                    g.DrawEllipse(p, 5, 13, 30, 14)
                    ' 8×8 filled circle from 16 centres on (20,20), the ellipse's centre.
                    Using b As New SolidBrush(p.Color) : g.FillEllipse(b, 16, 16, 8, 8) : End Using
                Case "Pan"
                    Dim pra As New Pen(p.Color, 2.0F) : pra.EndCap = LineCap.ArrowAnchor
                    Using pa2 As Pen = pra
                        ' Four lines from the centre (20,20) to the four corners, each with an
                        ' arrowhead at the outer end.
                        g.DrawLine(pa2, 20, 20, 8, 8) : g.DrawLine(pa2, 20, 20, 32, 8)
                        g.DrawLine(pa2, 20, 20, 8, 32) : g.DrawLine(pa2, 20, 20, 32, 32)
                    End Using
                Case "ZoomWindow"
                    ' Lens centred at (14,14) with radius 10, with a dashed square drawn inside
                    ' it.
                    g.DrawEllipse(p, 4, 4, 20, 20) : g.DrawLine(p, 20, 20, 34, 34)
                    Dim pra As New Pen(p.Color, 1.3F) : pra.DashStyle = DashStyle.Dash
                    Using pd As Pen = pra : g.DrawRectangle(pd, 8, 8, 12, 12) : End Using

                ' ── Architettura ──────────────────────────────────────────────────────────
                Case "Strutture"
                    ' Body rectangle plus two roof lines meeting at (20,5); the roof starts 2
                    ' units outside the body on each side.
                    g.DrawRectangle(p, 8, 17, 24, 17) : g.DrawLine(p, 6, 17, 20, 5) : g.DrawLine(p, 20, 5, 34, 17)
                Case "Muro"
                    ' Two parallel lines closed by two short verticals, giving a band 12 units
                    ' thick.
                    g.DrawLine(p, 6, 14, 34, 14) : g.DrawLine(p, 6, 26, 34, 26)
                    g.DrawLine(p, 6, 14, 6, 26) : g.DrawLine(p, 34, 14, 34, 26)
                Case "Porta1"
                    ' Frame lines, plus an arc from 270° (top) sweeping 90° to 0° (right side) in
                    ' the box 9..30 by 8..34.
                    g.DrawLine(p, 9, 34, 9, 8) : g.DrawLine(p, 9, 8, 30, 8) : g.DrawArc(p, 9, 8, 21, 26, 270, 90)
                Case "Porta2"
                    g.DrawLine(p, 6, 34, 6, 10) : g.DrawLine(p, 6, 10, 20, 10) : g.DrawArc(p, 6, 10, 15, 24, 270, 90)
                    ' The right leaf mirrors the left; the negative sweep draws its arc
                    ' counter-clockwise from 270° to 180°.
                    g.DrawLine(p, 34, 34, 34, 10) : g.DrawLine(p, 34, 10, 20, 10) : g.DrawArc(p, 19, 10, 15, 24, 270, -90)
                Case "Finestra"
                    ' Outline of the 6..34 by 16..24 band; the thinner line below splits it at y
                    ' 20.
                    g.DrawLine(p, 6, 16, 34, 16) : g.DrawLine(p, 6, 24, 34, 24) : g.DrawLine(p, 6, 16, 6, 24) : g.DrawLine(p, 34, 16, 34, 24)
                    Using pd As New Pen(p.Color, 1.3F) : g.DrawLine(pd, 6, 20, 34, 20) : End Using
                Case "Blocchi"
                    ' The third square starts at 13.5, so its centre is at 13.5 + 6.5 = 20, below
                    ' and between the top two.
                    g.DrawRectangle(p, 5, 5, 13, 13) : g.DrawRectangle(p, 22, 5, 13, 13) : g.DrawRectangle(p, 13.5F, 22, 13, 13)
                Case "CreaBlocco"
                    g.DrawRectangle(p, 7, 7, 26, 26)
                    ' Plus centred at (20,20), 7 units each way, inside the 26×26 square.
                    Using pa2 As New Pen(p.Color, 2.0F) : g.DrawLine(pa2, 20, 13, 20, 27) : g.DrawLine(pa2, 13, 20, 27, 20) : End Using
                Case "InserisciBlocco"
                    g.DrawRectangle(p, 7, 19, 26, 15)
                    Dim pra As New Pen(p.Color, 2.0F) : pra.EndCap = LineCap.ArrowAnchor
                    ' Arrow ends at y 17, 2 units above the box's top edge at y 19.
                    Using pa2 As Pen = pra : g.DrawLine(pa2, 20, 3, 20, 17) : End Using
                Case "EsplodiBlocco"
                    ' Four 13×13 squares in a 2×2 grid with a 6-unit gap between them.
                    g.DrawRectangle(p, 4, 4, 13, 13) : g.DrawRectangle(p, 23, 4, 13, 13) : g.DrawRectangle(p, 4, 23, 13, 13) : g.DrawRectangle(p, 23, 23, 13, 13)
                Case "Cubo3D"
                    ' Top, left and right faces share the vertex (20,18); the same three arrays
                    ' are repeated in "RenderHidden" and "RenderSolid" and must be edited
                    ' together.
                    Dim pt() As PointF = New PointF() {New PointF(20, 4), New PointF(33, 11), New PointF(20, 18), New PointF(7, 11)}
                    Dim pl() As PointF = New PointF() {New PointF(7, 11), New PointF(20, 18), New PointF(20, 33), New PointF(7, 26)}
                    Dim pr2() As PointF = New PointF() {New PointF(33, 11), New PointF(20, 18), New PointF(20, 33), New PointF(33, 26)}
                    g.DrawPolygon(p, pt) : g.DrawPolygon(p, pl) : g.DrawPolygon(p, pr2)
                Case "Sfera3D"
                    g.DrawEllipse(p, 5, 5, 28, 28)
                    ' Thinner flattened ellipse across the middle, centred vertically at 14+5 =
                    ' 19.
                    Using pe As New Pen(p.Color, 1.3F) : g.DrawEllipse(pe, 5, 14, 28, 10) : End Using
                Case "Cilindro3D"
                    ' The sides start at y 9 and 30, the vertical centres of the top (4+5) and
                    ' bottom (25+5) ellipses.
                    g.DrawEllipse(p, 8, 4, 24, 10) : g.DrawEllipse(p, 8, 25, 24, 10) : g.DrawLine(p, 8, 9, 8, 30) : g.DrawLine(p, 32, 9, 32, 30)
                Case "Cono3D"
                    ' Sides run from the apex (20,4) to x 8.5 and 31.5 at y 29, just inside the
                    ' base ellipse's left and right edges.
                    g.DrawEllipse(p, 8, 25, 24, 10) : g.DrawLine(p, 20, 4, 8.5F, 29) : g.DrawLine(p, 20, 4, 31.5F, 29)
                Case "Assi3D"
                    Dim pra As New Pen(p.Color, 2.0F) : pra.EndCap = LineCap.ArrowAnchor
                    ' All three arrows start at the origin (13,32); the third points down-left to
                    ' (3,38).
                    Using pa2 As Pen = pra : g.DrawLine(pa2, 13, 32, 34, 32) : g.DrawLine(pa2, 13, 32, 13, 7) : g.DrawLine(pa2, 13, 32, 3, 38) : End Using
                Case "Orbita3D"
                    ' Arc from 30° sweeping 280° to 310°, with a filled marker near the top-left.
                    g.DrawArc(p, 6, 6, 28, 28, 30, 280)
                    Using b As New SolidBrush(p.Color) : g.FillEllipse(b, 5, 4, 5, 5) : End Using
                ' One shared drawing for the four keys; only the arrow's end point differs.
                Case "IsoNE", "IsoNW", "IsoSW", "IsoSE"
                    Dim pts() As PointF = New PointF() {New PointF(20, 6), New PointF(34, 20), New PointF(20, 34), New PointF(6, 20)}
                    g.DrawPolygon(p, pts)
                    Dim cx As Single = 20 : Dim cy As Single = 20
                    ' hx and hy have no initial value; the inner Select assigns them on every
                    ' path.
                    Dim hx As Single : Dim hy As Single
                    Select Case entityType
                        Case "IsoNE"
                            ' In y-down coordinates (30,10) is the top-right corner area, the NE
                            ' direction.
                            hx = 30 : hy = 10
                        Case "IsoNW"
                            hx = 10 : hy = 10
                        Case "IsoSW"
                            hx = 10 : hy = 30
                        ' Case Else is only reached for "IsoSE", since the outer Case admits just
                        ' these four keys.
                        Case Else
                            hx = 30 : hy = 30
                    End Select
                    Dim pra As New Pen(p.Color, 2.0F) : pra.EndCap = LineCap.ArrowAnchor
                    ' Arrow from the diamond's centre (20,20) toward the chosen corner.
                    Using pa2 As Pen = pra : g.DrawLine(pa2, cx, cy, hx, hy) : End Using
                Case "ViewAxis"
                    g.DrawEllipse(p, 6, 6, 28, 28)
                    ' 6×6 dot from 17 centres on (20,20).
                    Using b As New SolidBrush(p.Color) : g.FillEllipse(b, 17, 17, 6, 6) : End Using
                Case "ViewFront"
                    g.DrawRectangle(p, 6, 6, 28, 28)
                Case "ViewSide"
                    ' Tall narrow rectangle, 14×32, against the square drawn for "ViewFront".
                    g.DrawRectangle(p, 13, 4, 14, 32)
                Case "RenderHidden"
                    Dim pt() As PointF = New PointF() {New PointF(20, 4), New PointF(33, 11), New PointF(20, 18), New PointF(7, 11)}
                    Dim pl() As PointF = New PointF() {New PointF(7, 11), New PointF(20, 18), New PointF(20, 33), New PointF(7, 26)}
                    Dim pr2() As PointF = New PointF() {New PointF(33, 11), New PointF(20, 18), New PointF(20, 33), New PointF(33, 26)}
                    g.DrawPolygon(p, pt) : g.DrawPolygon(p, pl) : g.DrawPolygon(p, pr2)
                    Dim pra As New Pen(p.Color, 1.3F) : pra.DashStyle = DashStyle.Dash
                    ' Dashed diagonal across the left face, from (7,11) to (20,33).
                    Using pd As Pen = pra : g.DrawLine(pd, 7, 11, 20, 33) : End Using
                Case "RenderSolid"
                    Dim pt() As PointF = New PointF() {New PointF(20, 4), New PointF(33, 11), New PointF(20, 18), New PointF(7, 11)}
                    Dim pl() As PointF = New PointF() {New PointF(7, 11), New PointF(20, 18), New PointF(20, 33), New PointF(7, 26)}
                    Dim pr2() As PointF = New PointF() {New PointF(33, 11), New PointF(20, 18), New PointF(20, 33), New PointF(33, 26)}
                    ' Alpha 90 out of 255 gives a translucent fill in the stroke colour; only the
                    ' two side faces are filled, and the top face is left open.
                    Using b As New SolidBrush(Color.FromArgb(90, p.Color))
                        g.FillPolygon(b, pl) : g.FillPolygon(b, pr2)
                    End Using
                    ' Outlines come after the fill, so edges are drawn over it.
                    g.DrawPolygon(p, pt) : g.DrawPolygon(p, pl) : g.DrawPolygon(p, pr2)
                Case "Materiale"
                    g.DrawEllipse(p, 4, 10, 32, 22)
                    ' The three dots use fixed colours, so a passed colour changes only the outer
                    ' ellipse.
                    Using b As New SolidBrush(Color.FromArgb(220, 90, 90)) : g.FillEllipse(b, 9, 15, 6, 6) : End Using
                    Using b As New SolidBrush(Color.FromArgb(90, 200, 110)) : g.FillEllipse(b, 18, 12, 6, 6) : End Using
                    Using b As New SolidBrush(Color.FromArgb(90, 140, 220)) : g.FillEllipse(b, 24, 20, 6, 6) : End Using
            End Select
        End Using
    End Sub


End Class
End Namespace
