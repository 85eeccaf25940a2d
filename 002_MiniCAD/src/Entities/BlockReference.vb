Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace MiniCAD.Entities

    ''' <summary>
    ''' Ein Block einfügen (INSERT in DXF / Instance eines BlockDefinition).
    ''' </summary>
    Public Class BlockReference
        Inherits EntityBase

        ''' <summary>Name des referenzierten Block-Templates.</summary>
        Public Property BlockName As String = ""

        ''' <summary>Einfügepunkt in Weltkoordinaten.</summary>
        Public Property InsertionPoint As PointF

        ''' <summary>Z-Einfügepunkt (3D-Verschiebung des Block-Ursprungs in Z).</summary>
        Public Property InsertionZ As Double = 0R

        ''' <summary>X-Skalierungsfaktor.</summary>
        Public Property ScaleX As Double = 1.0R

        ''' <summary>Y-Skalierungsfaktor (negativ = Y-Spiegelung im Block-Lokalraum).</summary>
        Public Property ScaleY As Double = 1.0R

        ''' <summary>Rotationswinkel in Grad.</summary>
        Public Property RotationDeg As Double = 0R

        ''' <summary>Block entlang Z gespiegelt.</summary>
        Public Property MirrorZ As Boolean = False

        ''' <summary>
        ''' Attribut-Texte aus dem INSERT-Beschreibungsblock (Index 0 = Blockname).
        ''' </summary>
        Public Property Attributes As String() = {"", "", "", "", ""}

        ''' <summary>
        ''' Labels aus dem Beschreibungsblock – werden mit dem BlockReference mitbewegt.
        ''' </summary>
        Public Property AttachedLabels As List(Of TextEntity) = New List(Of TextEntity)()

        ''' <summary>Geladene Block-Definition (kann Nothing sein).</summary>
        Public Property Definition As BlockDefinition = Nothing

        ''' <summary>True when the reference is left out of the 3D scene (AI photo-real looks only at the others).</summary>
        Public Property Is3DSuppressed As Boolean = False

        ''' <summary>The dynamic-block parameters of this reference (see DynamicBlockEditor); Nothing for a plain block.</summary>
        Public Property DynamicState As DynamicBlockState = Nothing

        ''' <summary>
        ''' Stretch of a block only partly inside the fence: the fence and the offset are taken into
        ''' the block's own coordinates and applied to the entities of its definition, one level
        ''' deeper. True when anything moved.
        ''' </summary>
        Public Function StretchWithFence(fence As StretchFence) As Boolean
            If Definition Is Nothing OrElse ScaleX = 0 OrElse ScaleY = 0 Then Return False
            Dim rad = RotationDeg * Math.PI / 180.0
            Dim cos = Math.Cos(rad), sin = Math.Sin(rad)
            Dim base = Definition.BasePoint
            ' World = insert + R * (S * (local - base)); the inverse takes a world point to the block.
            Dim toLocal = Function(x As Double, y As Double) As PointF
                              Dim wx = x - InsertionPoint.X, wy = y - InsertionPoint.Y
                              Return New PointF(CSng(base.X + (wx * cos + wy * sin) / ScaleX),
                                                CSng(base.Y + (-wx * sin + wy * cos) / ScaleY))
                          End Function
            Dim toWorld = Function(lx As Double, ly As Double) As PointF
                              Dim sx = (lx - base.X) * ScaleX, sy = (ly - base.Y) * ScaleY
                              Return New PointF(CSng(InsertionPoint.X + sx * cos - sy * sin),
                                                CSng(InsertionPoint.Y + sx * sin + sy * cos))
                          End Function
            Dim ldx = (fence.Dx * cos + fence.Dy * sin) / ScaleX
            Dim ldy = (-fence.Dx * sin + fence.Dy * cos) / ScaleY
            Dim inner As New StretchFence(Function(x, y)
                                              Dim w = toWorld(x, y)
                                              Return fence.IsInside(w.X, w.Y)
                                          End Function, ldx, ldy, fence.Depth + 1)
            Dim changed As Boolean = False
            For Each ent In Definition.Entities
                If inner.StretchEntity(ent) Then changed = True
            Next
            If changed Then Definition.EntityListVersion += 1
            Return changed
        End Function

        ''' <summary>Bearbeitung von Darstellungsattributen ist für Block-Referenzen nicht möglich.</summary>
        Public Overrides ReadOnly Property SupportsAppearanceEdit As Boolean
            Get
                ' Block references always report that appearance cannot be edited, whatever the
                ' base class allows.
                Return False
            End Get
        End Property

        ' ===================================================================
        ' Konstruktor
        ' ===================================================================

        Public Sub New(blockName As String, insertPt As PointF)
            Me.BlockName = blockName
            Me.InsertionPoint = insertPt
            ' Index 0 of Attributes always mirrors the block name. Clone goes through this
            ' constructor and then replaces the whole array, so the copied index 0 is the one that
            ' remains.
            Me.Attributes(0) = blockName
        End Sub

        ' ===================================================================
        ' EntityBase
        ' ===================================================================

        Public Overrides Function EntityType() As String
            Return "INSERT"
        End Function

        ''' <summary>
        ''' Zeichnet den Block (sofern Definition geladen) und alle angehängten Labels.
        ''' Wenn kein Block geladen ist, wird ein Platzhalterkreuz gezeichnet.
        ''' Bei unsichtbarem Layer (IsVisible) wird nichts gezeichnet.
        ''' </summary>
        Public Overrides Sub Draw(g As Graphics, vp As Drawing.Viewport)
            ' The flag also hides the attached labels, because they are drawn only further down.
            If Not IsVisible Then Return  ' Layer unsichtbar → nicht zeichnen

            ' The cross is 10 pixels wide in screen space, so it keeps its size at any zoom.
            ' Without a definition, attached labels are not drawn.
            If Definition Is Nothing Then
                ' Platzhalterkreuz als Kennzeichnung des Einfügepunkts
                Dim pt = vp.WorldToScreen(InsertionPoint)
                Using pen = MakePen()
                    g.DrawLine(pen, pt.X - 5, pt.Y, pt.X + 5, pt.Y)
                    g.DrawLine(pen, pt.X, pt.Y - 5, pt.X, pt.Y + 5)
                End Using
            Else
                Definition.Draw(g, vp, InsertionPoint, ScaleX, ScaleY, RotationDeg,
                                IsSelected, InsertionZ, MirrorZ, IsHovered)
                ' Angehängte Labels zeichnen
                For Each lbl In AttachedLabels
                    lbl.Draw(g, vp)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Hit-Test: Weltpunkt liegt innerhalb der Bounding-Box der Block-Definition
        ''' (oder nah am Einfügepunkt, wenn kein Block geladen).
        ''' </summary>
        Public Overrides Function HitTest(worldPt As PointF, tolerance As Double) As Boolean
            ' Nähe zum Einfügepunkt prüfen (wichtig für den Fall ohne Block-Definition)
            Dim dist As Double = Math.Sqrt((worldPt.X - InsertionPoint.X) ^ 2 +
                                           (worldPt.Y - InsertionPoint.Y) ^ 2)
            ' This distance check runs first, so a reference with no definition or with empty
            ' bounds can still be picked near its insertion point.
            If dist <= tolerance Then Return True

            ' Bounding-Box prüfen (wenn Block geladen)
            If Definition IsNot Nothing Then
                Dim bb = GetBoundingBox()
                ' For a rotated block this box is axis-aligned and larger than the block, so
                ' clicks in its empty corners also count as hits.
                If bb.HasValue Then Return bb.Value.Contains(worldPt)
            End If

            Return False
        End Function

        ''' <summary>
        ''' Berechnet die Bounding-Box in Weltkoordinaten unter Berücksichtigung
        ''' von Skalierung und Rotation des Einfügevorgangs.
        ''' Alle 4 Ecken der Block-Basis-Bounding-Box werden transformiert;
        ''' die AABB der Ergebnispunkte wird zurückgegeben.
        ''' Ohne Block-Definition wird eine kleine Box um den Einfügepunkt zurückgegeben.
        ''' </summary>
        Public Overrides Function GetBoundingBox() As RectangleF?
            ' The fallback is a 2 × 2 world-unit square centred on the insertion point.
            If Definition Is Nothing Then
                ' Fallback: kleiner Umgebungsrechteck zur Nähe-Erkennung
                Return New RectangleF(InsertionPoint.X - 1.0F, InsertionPoint.Y - 1.0F, 2.0F, 2.0F)
            End If

            Dim rawBB = Definition.GetBoundingBox()
            If Not rawBB.HasValue Then
                ' A definition without bounds gives a zero-size box at the insertion point.
                Return New RectangleF(InsertionPoint.X, InsertionPoint.Y, 0F, 0F)
            End If

            Dim bb = rawBB.Value

            ' Achsparallele Block: direktes Ergebnis ohne Rotation
            If RotationDeg = 0.0 AndAlso ScaleX > 0.0 AndAlso ScaleY > 0.0 Then
                Return New RectangleF(
                    CSng(InsertionPoint.X + bb.X * ScaleX),
                    CSng(InsertionPoint.Y + bb.Y * ScaleY),
                    CSng(bb.Width * ScaleX),
                    CSng(bb.Height * ScaleY))
            End If

            ' Allgemeiner Fall: alle 4 Ecken transformieren (Spiegelung + Rotation + Verschiebung)
            Dim rad As Double = RotationDeg * Math.PI / 180.0
            Dim cosT As Double = Math.Cos(rad)
            Dim sinT As Double = Math.Sin(rad)

            Dim corners = {
                New PointF(bb.Left, bb.Top),
                New PointF(bb.Right, bb.Top),
                New PointF(bb.Right, bb.Bottom),
                New PointF(bb.Left, bb.Bottom)}

            ' All four corners update these limits, so the start values never reach the result.
            Dim minX As Double = Double.MaxValue, minY As Double = Double.MaxValue
            Dim maxX As Double = Double.MinValue, maxY As Double = Double.MinValue

            For Each p In corners
                Dim sx As Double = p.X * ScaleX
                Dim sy As Double = p.Y * ScaleY
                ' Each corner is scaled, rotated about the insertion point, then moved. Example:
                ' corner (1, 0), scale 2, 90° becomes insertion + (0, 2).
                Dim wx As Double = InsertionPoint.X + sx * cosT - sy * sinT
                Dim wy As Double = InsertionPoint.Y + sx * sinT + sy * cosT
                If wx < minX Then minX = wx
                If wy < minY Then minY = wy
                If wx > maxX Then maxX = wx
                If wy > maxY Then maxY = wy
            Next

            Return New RectangleF(CSng(minX), CSng(minY), CSng(maxX - minX), CSng(maxY - minY))
        End Function

        ''' <summary>
        ''' Z-Bereich des Blocks: Bounding-Box der transformierten Block-Entitäten.
        ''' Explodiert den Block rekursiv (max. Tiefe 8 gegen Endlos-Rekursion),
        ''' transformiert alle Punkte und gibt Min/Max der Z-Koordinaten zurück.
        ''' </summary>
        Public Overrides Function GetZRange() As (Double, Double)?
            Return GetZRange(0)
        End Function

        ''' <summary>
        ''' Nested references at depth 8 or deeper return Nothing, so their Z values are left out of
        ''' the range.
        ''' </summary>
        Private Overloads Function GetZRange(depth As Integer) As (Double, Double)?
            If Definition Is Nothing OrElse depth >= 8 Then Return Nothing
            Dim explodedEnts = Definition.Explode(
                InsertionPoint, ScaleX, ScaleY, RotationDeg, Layer, InsertionZ, MirrorZ)
            Dim minZ As Double = Double.MaxValue, maxZ As Double = Double.MinValue
            Dim found As Boolean = False
            For Each childEnt In explodedEnts
                ' Child references go through this overload with depth + 1, so the depth limit
                ' holds along the whole chain.
                Dim cz As (Double, Double)? = If(TypeOf childEnt Is BlockReference,
                            DirectCast(childEnt, BlockReference).GetZRange(depth + 1),
                            childEnt.GetZRange())
                If cz.HasValue Then
                    found = True
                    minZ = Math.Min(minZ, cz.Value.Item1)
                    maxZ = Math.Max(maxZ, cz.Value.Item2)
                End If
            Next
            ' Returns Nothing when no exploded child has a Z range, for example an empty
            ' definition.
            If Not found Then Return Nothing
            Return (minZ, maxZ)
        End Function

        Public Overrides Sub Move(dx As Double, dy As Double)
            ' Labels move by the same offset, so they keep their position relative to the
            ' insertion point.
            InsertionPoint = New PointF(CSng(InsertionPoint.X + dx), CSng(InsertionPoint.Y + dy))
            For Each lbl In AttachedLabels
                lbl.Move(dx, dy)
            Next
        End Sub

        Public Overrides Sub Rotate(pivot As PointF, angleDeg As Double)
            InsertionPoint = RotatePoint(InsertionPoint, pivot, angleDeg)
            ' The block's own angle grows by the same amount the insertion point turns about the
            ' pivot.
            RotationDeg = NormalizeAngle(RotationDeg + angleDeg)
            For Each lbl In AttachedLabels
                lbl.Rotate(pivot, angleDeg)
            Next
        End Sub

        Public Overrides Sub Scale(pivot As PointF, factor As Double)
            InsertionPoint = ScalePoint(InsertionPoint, pivot, factor)
            ' Both factors keep the sign of the argument. A negative factor flips both axes, which
            ' equals a 180° rotation.
            ScaleX *= factor
            ScaleY *= factor
            For Each lbl In AttachedLabels
                lbl.Scale(pivot, factor)
            Next
        End Sub

        ''' <summary>
        ''' Spiegelt den Einfügepunkt, die Rotation und die Skalierung im Achsenspiegel-Vorgang.
        ''' Die lokale X-Skalierung (ScaleX) wird dabei negiert.
        ''' </summary>
        Public Overrides Sub Mirror(lineA As PointF, lineB As PointF)
            ' Spiegelachsenwinkel (Gerade der Spiegelung)
            Dim mirrorAngleDeg As Double = Math.Atan2(lineB.Y - lineA.Y, lineB.X - lineA.X) * 180.0 / Math.PI

            ' Einfügepunkt spiegeln
            InsertionPoint = MirrorPoint(InsertionPoint, lineA, lineB)

            ' Rotation: Spiegelung kehrt Drehsinn um und spiegelt die Achsenrichtung;
            ' die neue Gesamtrotation = 2 * mirrorAngle - oldRot + 180°.
            ' Wir wenden dies als Rotation + ScaleX-Negation an.
            RotationDeg = NormalizeAngle(2.0 * mirrorAngleDeg - RotationDeg + 180.0)

            ' Lokale X-Skalierung negieren (Spiegelung im Blockraum)
            ScaleX = -ScaleX

            ' Angehängte Labels ebenfalls spiegeln
            For Each lbl In AttachedLabels
                ' Example: with a mirror line along X and rotation 0, the new rotation is 180 and
                ' ScaleX is negated. Local (x, y) then maps to (x, -y), which is a true mirror.
                ' Labels use the same line, so they land on the mirrored block.
                lbl.Mirror(lineA, lineB)
            Next
        End Sub

        ''' <summary>
        ''' Osnap-Punkte: transformierte Basispunkte aller
        ''' Block-Entitäten (Endpunkte, Zentren etc.).
        ''' Transformation: Skalierung → Rotation → Verschiebung.
        ''' </summary>
        Public Overrides Function GetOsnapPoints() As List(Of Drawing.OsnapPoint)
            Dim pts As New List(Of Drawing.OsnapPoint)

            ' Without a definition the list is empty; not even the insertion point is offered as a
            ' snap point.
            If Definition Is Nothing Then Return pts

            ' Block-Basispunkt (Referenz für die Transformation aller Punkte)
            Dim base As PointF = Definition.BasePoint

            ' Rotationswinkel vorberechnen
            Dim rad As Double = RotationDeg * Math.PI / 180.0
            Dim cosT As Double = Math.Cos(rad)
            Dim sinT As Double = Math.Sin(rad)

            ' Alle rohen Block-Osnap-Punkte transformieren:
            ' Skalierung → Rotation → Einfügeposition
            For Each pt In Definition.GetRawOsnapPoints()
                ' Relativ zum Basispunkt
                Dim dx As Double = (pt.Point.X - base.X) * ScaleX
                ' Offsets are taken from Definition.BasePoint, so the base point lands on
                ' InsertionPoint. Example: base (0, 0), raw (2, 0), scale 1, 90°, insertion (5, 5)
                ' gives (5, 7).
                Dim dy As Double = (pt.Point.Y - base.Y) * ScaleY
                ' Rotation
                Dim rx As Double = dx * cosT - dy * sinT
                Dim ry As Double = dx * sinT + dy * cosT
                pts.Add(New Drawing.OsnapPoint(pt.SnapType,
                    New PointF(CSng(InsertionPoint.X + rx),
                               CSng(InsertionPoint.Y + ry)), Nothing))
            Next

            Return pts
        End Function

        Public Overrides Function Clone() As EntityBase
            Dim copy As New BlockReference(BlockName, InsertionPoint)
            ' The copy keeps the same Handle as the original.
            copy.Handle = Me.Handle
            copy.Layer = Me.Layer
            copy.EntityColor = Me.EntityColor
            copy.InsertionZ = Me.InsertionZ
            copy.ScaleX = Me.ScaleX
            copy.ScaleY = Me.ScaleY
            copy.RotationDeg = Me.RotationDeg
            copy.MirrorZ = Me.MirrorZ
            copy.Definition = Me.Definition          ' Referenz übernehmen (kein Deep-Copy)
            ' The array is copied, so editing the copy's attributes leaves the original's array
            ' unchanged.
            copy.Attributes = CType(Me.Attributes.Clone(), String())
            copy.MaterialColor     = Me.MaterialColor
            copy.MaterialSpecular  = Me.MaterialSpecular
            copy.MaterialShininess = Me.MaterialShininess
            For Each lbl In AttachedLabels
                ' The constructor starts the copy with an empty label list, so each label is
                ' cloned into it exactly once.
                copy.AttachedLabels.Add(CType(lbl.Clone(), TextEntity))
            Next
            Return copy
        End Function

    End Class

End Namespace
