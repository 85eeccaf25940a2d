' Parses DXF text, a sequence of two-line group-code/value pairs, into a DrawingDocument. It reads
' layers and text styles from TABLES, block definitions from BLOCKS, top-level entities from
' ENTITIES, and a few HEADER variables. A single cursor (_pos over _lines) moves two lines at a
' time through ReadPair, and most entity readers stop at the next code 0 and rewind to it, so the
' calling loop sees the next entity or section marker. Each entity reader returns one EntityBase,
' or Nothing when the entity is dropped; mesh faces travel through _pendingEntities, and TEXT
' labels tagged with MINICAD XDATA travel through _pendingLabels until they are attached to block
' references after every section is read. Circles, arcs, ellipses, lightweight polylines, inserts
' and solids with a non-default extrusion normal are moved from their object coordinate system to
' world coordinates, and ACIS solids and surfaces become wire and face geometry.
Imports System.Globalization
Imports MiniCAD.Drawing
Imports MiniCAD.Entities
Namespace MiniCAD.DXF
''' <summary>
''' Holds the parsing state for one input at a time. ReadFile and ReadFromText replace _lines and
''' reset _pos, and the XDATA, label and pending-entity fields are shared between the entity readers
''' and the section loops that call them. _textStyles is never cleared here, so style mappings read
''' by an earlier call stay available to later ones.
''' </summary>
Public Class DxfReader

    ''' <summary>
    ''' All input lines. A DXF group always takes two consecutive entries: the code line, then the
    ''' value line.
    ''' </summary>
    Private _lines() As String
    ''' <summary>
    ''' Index of the next code line. ReadPair advances it by 2, and readers save and restore it to
    ''' hand a code-0 pair back to their caller.
    ''' </summary>
    Private _pos As Integer
    ''' <summary>Entities produced alongside the current one (for example mesh faces);
    ''' they are appended to the list being read right after it.</summary>
    Private _pendingEntities As New List(Of EntityBase)

    ' ── Extended Data (XDATA) state for round-trip preservation ──────────────
    Private _xdataApp As String = ""
    ''' <summary>
    ''' _xdataApp holds the last code 1001 application name of the entity being read, and
    ''' _xdataValues holds every code 1000 string after it. ReadEntity clears both before LINE,
    ''' LWPOLYLINE and TEXT/MTEXT, the only readers that fill them, and PostProcessXData or the
    ''' label check reads them right after.
    ''' </summary>
    Private _xdataValues As New List(Of String)()

    ' ── TEXT entities with LABEL XDATA are collected for block attachment ────
    ''' <summary>Holds (textEntity, blockHandle) pairs resolved after parsing.</summary>
    Private _pendingLabels As New List(Of (Text As TextEntity, BlockHandle As String))()

    ' ── Text style table: styleName → fontName ──────────────────────────────
    ''' <summary>Maps DXF text style names to font names.
    ''' Populated from the TABLES section before entities are read.</summary>
    Private _textStyles As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>When true, SOLID, 3DFACE and ACIS entities are read.
    ''' When false (default), they are skipped.</summary>
    Public Property Allow3DEntities As Boolean = False

    ''' <summary>
    ''' Replaces the document content: Clear runs before parsing, and FileName records the source
    ''' path.
    ''' </summary>
    Public Sub ReadFile(filePath As String, doc As DrawingDocument)
        ' ReadAllLines already splits on CR, LF and CRLF, so each DXF code and each value lands in
        ' its own entry.
        _lines = System.IO.File.ReadAllLines(filePath)
        _pos = 0
        doc.Clear()
        doc.FileName = filePath
        ParseContent(doc)
    End Sub

    ''' <summary>Reads a DXF drawing from raw text instead of a file path.</summary>
    Public Sub ReadFromText(dxfText As String, doc As DrawingDocument)
        ' CRLF comes first in the separator list, so it is matched as one break. Splitting it as
        ' CR and then LF would insert an empty entry and shift every following code/value pair by
        ' one line.
        _lines = dxfText.Split({Chr(13) & Chr(10), Chr(10), Chr(13)}, StringSplitOptions.None)
        _pos = 0
        ' The document is neither cleared nor renamed here, so the parsed content is added to
        ' whatever doc already holds.
        ParseContent(doc)
    End Sub

    ''' <summary>
    ''' Top-level loop. It scans pairs until a 0/SECTION and hands each section to ReadSection. It
    ''' stops at EOF, at the end of the lines, or at the first code line that is not an integer.
    ''' Afterwards it resolves block references, falls back to *Model_Space content when no entity
    ''' was added, attaches label texts and resyncs the handle counter, in that order.
    ''' </summary>
    Private Sub ParseContent(doc As DrawingDocument)
        ' Entity count before this parse. Because ReadFromText does not clear doc, comparing
        ' against this count tells whether this input added any top-level entity.
        Dim entStartIdx As Integer = doc.Entities.Count
        ' Labels left from an earlier parse must not be attached to this document's blocks.
        _pendingLabels.Clear()
        While _pos < _lines.Length
            Dim code As Integer = 0
            Dim value As String = ""
            ' ReadPair returns False at the end of the lines or when the code line is not an
            ' integer. Either case ends the whole parse.
            If Not ReadPair(code, value) Then Exit While
            ' Pairs with a non-zero code outside any section are ignored, so stray pairs between
            ' sections do not break the scan.
            If code = 0 Then
                Select Case value.ToUpperInvariant()
                    Case "SECTION" : ReadSection(doc)
                    Case "EOF" : Exit While
                End Select
            End If
        End While
        ' Resolve block references after all blocks are loaded
        doc.ResolveBlocks()

        ' Some files keep their entities only in *Model_Space
        If doc.Entities.Count = entStartIdx Then
            ' Fallback for inputs whose ENTITIES section is empty or missing. Only when this parse
            ' added no top-level entity at all are the entities of the *Model_Space block copied
            ' into the top-level list.
            Dim msBlock As BlockDefinition = Nothing
            If doc.Blocks.TryGetValue("*Model_Space", msBlock) AndAlso msBlock.Entities.Count > 0 Then
                For Each msEnt In msBlock.Entities
                    ' Entities are added in block order and their coordinates are used as stored.
                    ' This places them correctly because ReadBlockDef resets the base point of
                    ' every name starting with * to (0,0).
                    doc.Entities.Add(msEnt)
                Next
                ' Resolved again because the copied entities may include block references that
                ' were not in the list when ResolveBlocks first ran.
                doc.ResolveBlocks()
            End If
        End If

        ' Attach label TEXT entities to their parent INSERT blocks (XDATA round-trip)
        If _pendingLabels.Count > 0 Then
            ' Maps each block reference's handle to the reference. If two references share a
            ' handle, the later one in the list wins.
            Dim handleToBlock As New Dictionary(Of String, BlockReference)()
            For Each ent In doc.Entities
                ' References without a handle can never match a LABEL tag, so they are left out.
                If TypeOf ent Is BlockReference AndAlso Not String.IsNullOrEmpty(ent.Handle) Then
                    handleToBlock(ent.Handle) = CType(ent, BlockReference)
                End If
            Next
            For Each pair In _pendingLabels
                Dim bref As BlockReference = Nothing
                ' Labels whose handle matches no top-level block reference are dropped. ReadEntity
                ' returned Nothing for them, so they are not in doc.Entities either.
                If handleToBlock.TryGetValue(pair.BlockHandle, bref) Then
                    ' Labels attach only to references in doc.Entities, never to references nested
                    ' inside block definitions.
                    bref.AttachedLabels.Add(pair.Text)
                End If
            Next
            _pendingLabels.Clear()
        End If

        ' Called last, once entities from every path, including copied model space entities and
        ' attached labels, are in place.
        doc.ResyncHandleCounter()
    End Sub

    ''' <summary>
    ''' Called right after a 0/SECTION pair. The next pair must be code 2 with the section name;
    ''' otherwise only that pair is consumed, and ParseContent resumes scanning for the next
    ''' section.
    ''' </summary>
    Private Sub ReadSection(doc As DrawingDocument)
        Dim code As Integer = 0
        Dim name As String = ""
        If Not ReadPair(code, name) OrElse code <> 2 Then Return
        ' Section names match case-insensitively. Any section other than the four below is skipped
        ' up to its ENDSEC.
        Select Case name.ToUpperInvariant()
            Case "HEADER" : ReadHeader(doc)
            Case "TABLES" : ReadTables(doc)
            Case "BLOCKS" : ReadBlocks(doc)
            ' Top-level entities go straight into doc.Entities.
            Case "ENTITIES" : ReadEntities(doc, doc.Entities)
            Case Else : SkipSection()
        End Select
    End Sub

    ''' <summary>
    ''' Reads header variables until ENDSEC. A code 9 pair names a variable, and the pairs after it
    ''' count as that variable's values until the next code 9. Only $INSUNITS, $INSBASE and
    ''' $MINICAD_DWGSCALE are used; all other variables are passed over.
    ''' </summary>
    Private Sub ReadHeader(doc As DrawingDocument)
        Dim currentVar As String = ""
        Dim insBaseX As Double = 0, insBaseY As Double = 0
        Dim hasInsBase As Boolean = False
        While _pos < _lines.Length
            Dim code As Integer = 0
            Dim value As String = ""
            ' A broken pair ends the header at once, and $INSBASE is then not stored even if it
            ' was read.
            If Not ReadPair(code, value) Then Return
            If code = 0 AndAlso value.Equals("ENDSEC", StringComparison.OrdinalIgnoreCase) Then Exit While
            If code = 9 Then
                ' Upper-cased so the comparisons below match however the input spells the name.
                currentVar = value.ToUpperInvariant()
            ElseIf currentVar = "$INSUNITS" AndAlso code = 70 Then
                Dim iVal As Integer = 0
                If Integer.TryParse(value.Trim(), iVal) Then
                    Try
                        ' The integer is cast straight to DrawingUnits. The empty Catch keeps a
                        ' failed conversion from aborting the read, leaving doc.Units unchanged in
                        ' that case.
                        doc.Units = CType(iVal, DrawingUnits)
                    Catch
                    End Try
                End If
            ElseIf currentVar = "$INSBASE" Then
                Select Case code
                    Case 10
                        ParseDouble(value, insBaseX)
                        ' Only code 10 marks the base as present. An input that gives only code 20
                        ' leaves InsertionBase untouched, a missing 20 leaves Y at 0, and code 30
                        ' is ignored.
                        hasInsBase = True
                    Case 20
                        ParseDouble(value, insBaseY)
                End Select
            ElseIf currentVar = "$MINICAD_DWGSCALE" AndAlso code = 40 Then
                ' Custom drawing scale written by MiniCAD
                Dim dwgScale As Double = 0
                ParseDouble(value, dwgScale)
                ' Zero, negative or unparsable scales keep the document's current DrawingScale.
                If dwgScale > 0 Then doc.DrawingScale = dwgScale
            End If
        End While
        ' Store the insertion base
        If hasInsBase Then
            ' Stored in single precision, so coordinates with more than about seven significant
            ' digits are rounded.
            doc.InsertionBase = New PointF(CSng(insBaseX), CSng(insBaseY))
        End If
    End Sub

    ''' <summary>
    ''' Consumes pairs up to and including 0/ENDSEC, so the next pair ParseContent reads is the
    ''' following section marker.
    ''' </summary>
    Private Sub SkipSection()
        While _pos < _lines.Length
            Dim code As Integer = 0
            Dim value As String = ""
            If Not ReadPair(code, value) Then Exit While
            If code = 0 AndAlso value.Equals("ENDSEC", StringComparison.OrdinalIgnoreCase) Then Exit While
        End While
    End Sub

    ''' <summary>
    ''' Walks TABLES until ENDSEC and hands each 0/TABLE to ReadTable. Pairs outside a TABLE are
    ''' ignored.
    ''' </summary>
    Private Sub ReadTables(doc As DrawingDocument)
        While _pos < _lines.Length
            Dim code As Integer = 0
            Dim value As String = ""
            If Not ReadPair(code, value) Then Exit While
            If code = 0 Then
                If value.Equals("ENDSEC", StringComparison.OrdinalIgnoreCase) Then Exit While
                If value.Equals("TABLE", StringComparison.OrdinalIgnoreCase) Then
                    ReadTable(doc)
                End If
            End If
        End While
    End Sub

    ''' <summary>
    ''' After 0/TABLE the next pair must be 2/table name; otherwise only that pair is consumed.
    ''' Inside the table only LAYER entries of a LAYER table and STYLE entries of a STYLE table are
    ''' read. Every other pair, such as the table's own header codes or entries of other table
    ''' types, is passed over until ENDTAB.
    ''' </summary>
    Private Sub ReadTable(doc As DrawingDocument)
        Dim code As Integer = 0
        Dim name As String = ""
        If Not ReadPair(code, name) OrElse code <> 2 Then Return
        Dim tableType As String = name.ToUpperInvariant()

        While _pos < _lines.Length
            ' Reusing name for the entry type is harmless because tableType has already captured
            ' the table name.
            If Not ReadPair(code, name) Then Exit While
            If code = 0 Then
                If name.Equals("ENDTAB", StringComparison.OrdinalIgnoreCase) Then Exit While
                If tableType = "LAYER" AndAlso name.Equals("LAYER", StringComparison.OrdinalIgnoreCase) Then
                    ReadLayerEntry(doc)
                ElseIf tableType = "STYLE" AndAlso name.Equals("STYLE", StringComparison.OrdinalIgnoreCase) Then
                    ReadStyleEntry()
                End If
            End If
        End While
    End Sub

    ''' <summary>
    ''' Reads one layer record up to the next code 0. The sign of code 62 carries visibility: 62 =
    ''' -3 gives a Lime layer that is not visible, while 62 = 3 gives a visible Lime layer. Bit 1 of
    ''' code 70 sets IsFrozen and bit 4 sets IsLocked, so 70 = 5 gives a frozen, locked layer.
    ''' </summary>
    Private Sub ReadLayerEntry(doc As DrawingDocument)
        Dim layerName As String = "0"
        Dim colorIndex As Integer = 7
        Dim flagValue As Integer = 0
        While _pos < _lines.Length
            Dim code As Integer = 0
            Dim value As String = ""
            Dim savedPos As Integer = _pos
            If Not ReadPair(code, value) Then Return
            ' Rewinding puts the code-0 pair back so ReadTable sees the next LAYER entry or
            ' ENDTAB.
            If code = 0 Then _pos = savedPos : Exit While
            Select Case code
                Case 2 : layerName = value
                ' Integer.TryParse sets its target to 0 on failure. An unreadable color therefore
                ' gives index 0, which AciToColor maps to White, and the layer stays visible.
                Case 62 : Integer.TryParse(value.Trim(), colorIndex)
                Case 70 : Integer.TryParse(value.Trim(), flagValue)
            End Select
        End While
        Dim li As New LayerInfo(layerName)
        ' Math.Abs strips the visibility sign before the color lookup.
        li.Color = AciToColor(Math.Abs(colorIndex))
        li.IsVisible = (colorIndex >= 0)
        li.IsFrozen = (flagValue And 1) <> 0
        li.IsLocked = (flagValue And 4) <> 0
        ' A later entry with the same name replaces the earlier one.
        doc.Layers(layerName) = li
    End Sub

    ''' <summary>
    ''' Reads one STYLE record and records the font name to use for texts of that style. A font name
    ''' from ACAD XDATA (code 1000 after 1001 ACAD) wins. Otherwise the primary font file from code
    ''' 3 is used without folder and extension, so 3 = fonts\simple.shx maps the style to simple.
    ''' Styles without a name, or without any font, are not recorded.
    ''' </summary>
    Private Sub ReadStyleEntry()
        Dim name As String = "", fontFile As String = "", bigFontFile As String = ""
        Dim appId As String = ""
        While _pos < _lines.Length
            Dim code As Integer = 0
            Dim value As String = ""
            Dim savedPos As Integer = _pos
            If Not ReadPair(code, value) Then Return
            If code = 0 Then _pos = savedPos : Exit While
            Select Case code
                Case 2    : name = value
                Case 3    : fontFile = value.Trim()
                ' Remembers which XDATA application the following 1000 values belong to; only
                ' values under ACAD are used.
                Case 1001 : appId = value.Trim()
                ' Each further ACAD 1000 value overwrites the previous one, so the last one is
                ' kept.
                Case 1000 : If appId.Equals("ACAD", StringComparison.OrdinalIgnoreCase) Then bigFontFile = value.Trim()
            End Select
        End While
        If Not String.IsNullOrEmpty(name) Then
            Dim resolvedFont As String = bigFontFile
            If String.IsNullOrEmpty(resolvedFont) AndAlso Not String.IsNullOrEmpty(fontFile) Then
                resolvedFont = System.IO.Path.GetFileNameWithoutExtension(fontFile)
            End If
            ' Keys compare case-insensitively, so a text naming the style in another letter case
            ' still finds it. A later style with the same name replaces the mapping.
            If Not String.IsNullOrEmpty(resolvedFont) Then _textStyles(name) = resolvedFont
        End If
    End Sub

    ''' <summary>
    ''' Walks BLOCKS until ENDSEC and hands each 0/BLOCK to ReadBlockDef. The pairs that follow a
    ''' consumed 0/ENDBLK have non-zero codes, so this loop passes over them.
    ''' </summary>
    Private Sub ReadBlocks(doc As DrawingDocument)
        While _pos < _lines.Length
            Dim code As Integer = 0
            Dim value As String = ""
            If Not ReadPair(code, value) Then Exit While
            If code = 0 Then
                If value.Equals("ENDSEC", StringComparison.OrdinalIgnoreCase) Then Exit While
                If value.Equals("BLOCK", StringComparison.OrdinalIgnoreCase) Then
                    ReadBlockDef(doc)
                End If
            End If
        End While
    End Sub

    ''' <summary>
    ''' Reads the BLOCK header (2 = name, 10/20 = base point) up to its first code 0, then reads its
    ''' entities up to ENDBLK. The definition is stored in doc.Blocks under its name.
    ''' </summary>
    Private Sub ReadBlockDef(doc As DrawingDocument)
        Dim blkName As String = ""
        Dim bx As Double = 0, by As Double = 0
        While _pos < _lines.Length
            Dim code As Integer = 0
            Dim value As String = ""
            Dim savedPos As Integer = _pos
            If Not ReadPair(code, value) Then Return
            If code = 0 Then _pos = savedPos : Exit While
            Select Case code
                Case 2 : blkName = value
                ' Parsed directly with the same invariant-culture rules as ParseDouble. A failed
                ' parse sets the coordinate to 0.
                Case 10 : Double.TryParse(value.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, bx)
                Case 20 : Double.TryParse(value.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, by)
            End Select
        End While

        ' Names starting with *, such as *Model_Space, *Paper_Space or anonymous dimension blocks,
        ' get base (0,0). ReadDimension places its reference at (0,0), so with a zero base a
        ' dimension's geometry appears at the coordinates stored in its block.
        If blkName.StartsWith("*") Then
            ' Anonymous / paper space blocks: the base point is reset to (0,0)
            ' so the INSERT entity carries the real origin.
            bx = 0
            by = 0
        End If
        Dim blkDef As New BlockDefinition(blkName) With {.BasePoint = New PointF(CSng(bx), CSng(by))}

        ' Read block entities into a temporary list
        Dim tempEntities As New List(Of EntityBase)()
        ' Consumes through 0/ENDBLK. Mesh faces produced inside the block are included in
        ' tempEntities right after the entity that produced them.
        ReadEntitiesUntilEndBlock(tempEntities)

        ' With 3D entities enabled, circles and arcs inside block definitions
        ' are tessellated into polylines.
        If Allow3DEntities Then
            ' Only circles and arcs placed directly in the block are replaced; everything else
            ' passes through as read. A circle of radius 5 becomes a closed 32-vertex polyline,
            ' and an arc becomes a 25-point open polyline. Top-level circles and arcs are not
            ' affected.
            Dim tessellated As New List(Of EntityBase)(tempEntities.Count)
            For Each bEnt In tempEntities
                If TypeOf bEnt Is CircleEntity Then
                    tessellated.Add(TessellateCircleToDisc(CType(bEnt, CircleEntity)))
                ElseIf TypeOf bEnt Is ArcEntity Then
                    tessellated.Add(TessellateArcToSpline(CType(bEnt, ArcEntity)))
                Else
                    tessellated.Add(bEnt)
                End If
            Next
            tempEntities = tessellated
        End If

        ' Add the entities to the block definition
        For Each bEnt In tempEntities
            blkDef.AddEntity(bEnt)
        Next

        ' A BLOCK without a code 2 name is read and then discarded. A repeated name replaces the
        ' earlier definition.
        If Not String.IsNullOrEmpty(blkName) Then
            doc.Blocks(blkName) = blkDef
        End If
    End Sub

    ''' <summary>Tessellates a <see cref="CircleEntity"/> into a closed
    ''' polyline.</summary>
    Private Shared Function TessellateCircleToDisc(circ As CircleEntity) As PolylineEntity
        ' Delegates to BuildDiscPolyline, carrying over handle, layer, color and the circle's
        ' elevation. MaterialColor is copied only on the arc path.
        Return BuildDiscPolyline(circ.Handle, circ.Layer, circ.EntityColor,
            circ.Center.X, circ.Center.Y, circ.CenterZ, circ.Radius)
    End Function

    ''' <summary>Tessellates an <see cref="ArcEntity"/> into an open
    ''' polyline.</summary>
    Private Shared Function TessellateArcToSpline(arc As ArcEntity) As PolylineEntity
        ' Sweep runs counter-clockwise from start angle to end angle. For start 350 and end 10 the
        ' difference is -340, which becomes 20 degrees. Equal angles give a full 360-degree ring
        ' instead of an empty arc.
        Dim sweepDeg As Double = arc.EndAngleDeg - arc.StartAngleDeg
        If sweepDeg <= 0 Then sweepDeg += 360
        ' A fixed 24 segments, giving 25 points including both ends, whatever the sweep or radius.
        Dim segments As Integer = 24
        Dim pts As New List(Of PointF)(segments + 1)
        Dim zs As New List(Of Double)(segments + 1)
        For i As Integer = 0 To segments
            Dim t = arc.StartAngleDeg + sweepDeg * i / segments
            Dim rad = t * Math.PI / 180.0
            ' Points are computed in double precision and only then narrowed to single precision.
            pts.Add(New PointF(CSng(arc.Center.X + arc.Radius * Math.Cos(rad)),
                             CSng(arc.Center.Y + arc.Radius * Math.Sin(rad))))
            zs.Add(arc.CenterZ)
        Next
        Dim spline As New PolylineEntity(pts, False)
        spline.VertexZList.AddRange(zs)
        spline.Handle = arc.Handle
        spline.Layer = arc.Layer
        spline.EntityColor = arc.EntityColor
        spline.MaterialColor = arc.MaterialColor
        ' Store original arc parameters
        spline.CircleCenter = arc.Center
        spline.CircleRadius = arc.Radius
        Return spline
    End Function

    ''' <summary>Reads entities inside a BLOCK definition until ENDBLK or ENDSEC.
    ''' All entities go into <paramref name="entities"/>.</summary>
    Private Sub ReadEntitiesUntilEndBlock(entities As List(Of EntityBase))
        ' Same loop as ReadEntities, but it ends on ENDBLK, or on ENDSEC when the block has no
        ' ENDBLK. Pairs with a non-zero code between entities are ignored.
        While _pos < _lines.Length
            Dim code As Integer = 0
            Dim value As String = ""
            If Not ReadPair(code, value) Then Exit While
            If code = 0 Then
                Select Case value.ToUpperInvariant()
                    Case "ENDBLK", "ENDSEC"
                        Exit While
                    Case Else
                        ' ReadEntity consumes the entity's pairs and rewinds to the next code 0,
                        ' so this loop resumes on an entity boundary.
                        Dim ent As EntityBase = ReadEntity(value)
                        If ent IsNot Nothing Then entities.Add(ent)
                        ' Pending entities such as mesh faces are added after the entity that
                        ' produced them. When that reader returned Nothing, they take its place in
                        ' the list order.
                        If _pendingEntities.Count > 0 Then
                            entities.AddRange(_pendingEntities)
                            _pendingEntities.Clear()
                        End If
                End Select
            End If
        End While
    End Sub

    ''' <summary>
    ''' Reads top-level entities into the given list until ENDSEC. ReadEntity returns Nothing for
    ''' skipped, code-67-flagged, label and mesh entities, so only real results are added here.
    ''' </summary>
    Private Sub ReadEntities(doc As DrawingDocument, entities As List(Of EntityBase))
        While _pos < _lines.Length
            Dim code As Integer = 0
            Dim value As String = ""
            If Not ReadPair(code, value) Then Exit While
            If code = 0 Then
                If value.Equals("ENDSEC", StringComparison.OrdinalIgnoreCase) Then Exit While
                Dim ent As EntityBase = ReadEntity(value)
                If ent IsNot Nothing Then entities.Add(ent)
                If _pendingEntities.Count > 0 Then
                    entities.AddRange(_pendingEntities)
                    _pendingEntities.Clear()
                End If
            End If
        End While
    End Sub

    ''' <summary>
    ''' Dispatches on the entity type name, case-insensitively, to the matching reader. Each reader
    ''' starts just after the 0/type pair and leaves _pos on the next code 0. Unlisted types, and 3D
    ''' types while Allow3DEntities is False, go through SkipEntity, which keeps the stream aligned.
    ''' </summary>
    Private Function ReadEntity(entityType As String) As EntityBase
        Select Case entityType.ToUpperInvariant()
            ' XDATA is cleared first because ReadLine appends to _xdataValues. PostProcessXData
            ' may then replace the line with a wall, door or window, or drop it.
            Case "LINE"    : _xdataApp = "" : _xdataValues.Clear() : Return PostProcessXData(ReadLine())
            Case "CIRCLE"  : Return ReadCircle()
            Case "ARC"     : Return ReadArc()
            Case "ELLIPSE" : Return ReadEllipse()
            ' A lightweight polyline carrying MURO XDATA becomes a WallEntity whose points come
            ' from its P: values, not from its own vertices.
            Case "LWPOLYLINE" : _xdataApp = "" : _xdataValues.Clear() : Return PostProcessXData(ReadLwPolyline())
            Case "POLYLINE": Return ReadPolyline()
            Case "SPLINE"  : Return ReadSpline()
            ' Both text kinds share one reader. MTEXT differs only in content cleanup and in how
            ' its attachment point maps to alignment.
            Case "TEXT", "MTEXT"
                _xdataApp = "" : _xdataValues.Clear()
                Dim txt As Object = ReadText(entityType)
                ' Label TEXTs (XDATA "LABEL:<handle>") are not returned; they are
                ' kept for attachment to their block after parsing.
                If _xdataApp = "MINICAD" AndAlso _xdataValues.Count > 0 AndAlso
                   _xdataValues(0).StartsWith("LABEL:") Then
                    ' Substring(6) strips the six characters of LABEL:, so LABEL:2F gives block
                    ' handle 2F. A label read inside a BLOCK also goes to _pendingLabels, and it
                    ' is matched only against top-level references.
                    If txt IsNot Nothing Then _pendingLabels.Add((CType(txt, TextEntity), _xdataValues(0).Substring(6)))
                    Return Nothing
                End If
                ' Only texts get the label treatment. Any other MINICAD XDATA on a text, including
                ' SKIP, is ignored and the text is returned as read.
                Return CType(txt, TextEntity)
            ' ATTDEF definitions and ATTRIB values are both read as plain text entities.
            Case "ATTRIB", "ATTDEF" : Return ReadAttrib()
            Case "INSERT"  : Return ReadInsert()
            ' A DIMENSION becomes a reference to its block, not measured geometry.
            Case "DIMENSION": Return ReadDimension()
            Case "SOLID"
                If Allow3DEntities Then Return ReadSolid()
                SkipEntity() : Return Nothing
            Case "3DFACE"
                ' Single-line If: the Else branch runs both SkipEntity and Return Nothing.
                If Allow3DEntities Then Return Read3DFace() Else SkipEntity() : Return Nothing
            ' MESH is read whatever Allow3DEntities says. It always returns Nothing and delivers
            ' its faces through _pendingEntities.
            Case "MESH"    : Return ReadMesh()
            Case "POINT"
                Return ReadPoint()
            Case "3DSOLID", "BODY", "REGION"
                ' 3DSOLID, BODY and REGION share the ACIS solid reader, which yields wire edges
                ' and faces.
                If Allow3DEntities Then Return ReadAcisSolid() Else SkipEntity() : Return Nothing
            Case "SURFACE", "PLANESURFACE", "EXTRUDEDSURFACE", "REVOLVEDSURFACE", "SWEPTSURFACE", "LOFTEDSURFACE"
                ' All surface kinds share the ACIS surface reader, which yields a single closed
                ' outline.
                If Allow3DEntities Then Return ReadAcisSurface() Else SkipEntity() : Return Nothing
            ' ── MiniCAD building entities ─
            Case "MURO"    : Return ReadWall()
            Case "PORTA1"  : Return ReadDoor(DoorType.SingleLeaf)
            Case "PORTA2"  : Return ReadDoor(DoorType.DoubleLeaf)
            Case "FINESTRA": Return ReadWindow()
            Case Else      : SkipEntity() : Return Nothing
        End Select
    End Function

    ''' <summary>Reads a POINT DXF entity.</summary>
    Private Function ReadPoint() As PointEntity
        ' Missing coordinates default to 0. Code 30 is kept separately as LocationZ because the
        ' location itself is a 2D single-precision PointF.
        Dim x As Double = 0, y As Double = 0, z As Double = 0
        Dim layerName As String = "0", handleStr As String = ""
        Dim colorIdx As Integer = 256
        Dim hideFlag As Integer = 0
        While _pos < _lines.Length
            Dim savedPos As Integer = _pos
            Dim code As Integer = 0
            Dim value As String = ""
            If Not ReadPair(code, value) Then Return Nothing
            If code = 0 Then _pos = savedPos : Exit While
            Select Case code
                Case 5  : handleStr = value
                Case 8  : layerName = value
                Case 62 : Integer.TryParse(value.Trim(), colorIdx)
                Case 67 : Integer.TryParse(value.Trim(), hideFlag)
                Case 10 : ParseDouble(value, x)
                Case 20 : ParseDouble(value, y)
                Case 30 : ParseDouble(value, z)
            End Select
        End While
        ' Code 67 equal to 1 drops the entity. Every reader that reads code 67 applies this same
        ' rule after its pairs are consumed.
        If hideFlag = 1 Then Return Nothing
        ' Color index 256 and 0 both give White; any other index goes through AciToColor. The same
        ' rule recurs in the other readers, except doors and windows, which use their own default
        ' colors.
        Dim pt As New PointEntity(New PointF(CSng(x), CSng(y))) With {
            .Handle = handleStr,
            .Layer = layerName,
            .EntityColor = If(colorIdx = 256 OrElse colorIdx = 0, Color.White, AciToColor(colorIdx)),
            .LocationZ = z
        }
        Return pt
    End Function

    ''' <summary>
    ''' Consumes an entity's pairs up to the next code 0 and rewinds to it. An unknown or disabled
    ''' entity therefore leaves no trace, and the next one is read normally.
    ''' </summary>
    Private Sub SkipEntity()
        While _pos < _lines.Length
            Dim savedPos As Integer = _pos
            Dim code As Integer = 0
            Dim val As String = ""
            If Not ReadPair(code, val) Then Exit While
            If code = 0 Then _pos = savedPos : Exit While
        End While
    End Sub

    ''' <summary>If the entity being read has XDATA with a MINICAD tag, reconstruct
    ''' the original building entity; otherwise return <paramref name="e"/>
    ''' unchanged.  This allows round-trip preservation of MURO, PORTA, FINESTRA, etc.</summary>
    Private Function PostProcessXData(e As EntityBase) As EntityBase
        ' Only MINICAD XDATA with at least one value changes the entity. The first value is the
        ' tag, and the rest are parameters.
        If _xdataApp <> "MINICAD" OrElse _xdataValues.Count = 0 Then Return e
        Dim tag As String = _xdataValues(0)
        ' A SKIP tag drops the entity even when its geometry was read correctly.
        If tag = "SKIP" Then Return Nothing
        ' A base entity that was dropped, for example by code 67, is not rebuilt.
        If e Is Nothing Then Return Nothing
        ' Reconstruct complex entity from XDATA parameters
        Return ReconstructFromXData(e, tag)
    End Function

    ''' <summary>Reconstructs a MiniCAD building entity (WallEntity,
    ''' DoorEntity, WindowEntity) from the XDATA tag and parameters stored
    ''' during DXF export.  Falls back to <paramref name="baseEnt"/> when the
    ''' tag is incomplete or unknown.</summary>
    Private Function ReconstructFromXData(baseEnt As EntityBase, tag As String) As EntityBase
        ' Tag fields are separated by colons, and pp(0) selects the entity kind. Numeric fields
        ' use invariant culture, and an unparsable field becomes 0.
        Dim pp() As String = tag.Split(":"c)
        Select Case pp(0)
            Case "MURO"
                ' XDATA: "MURO:<Width>:<ZHeight>:<IsClosed>" followed by one XDATA value per point.
                ' Each value is "P:<X>:<Y>".
                If pp.Length < 4 Then Return baseEnt
                ' Example: tag MURO:300:2700:1 with values P:0:0 and P:5000:0 gives a closed wall,
                ' 300 wide and 2700 high, along the centerline (0,0)-(5000,0). Only the exact
                ' string 1 in the fourth field closes it.
                Dim wW As Double, wH As Double, wC As Boolean
                ParseDouble(pp(1), wW) : ParseDouble(pp(2), wH) : wC = (pp(3) = "1")
                Dim wall As New WallEntity() With {
                    .Handle = baseEnt.Handle, .Layer = baseEnt.Layer,
                    .EntityColor = baseEnt.EntityColor,
                    .Width = wW, .ZHeight = wH, .IsClosed = wC}
                ' Points come from the XDATA values after the tag, in order. Values that do not
                ' start with P:, or have fewer than three fields, are skipped.
                For pi As Integer = 1 To _xdataValues.Count - 1
                    Dim pStr As String = _xdataValues(pi)
                    If pStr.StartsWith("P:") Then
                        Dim toks() As String = pStr.Split(":"c)
                        If toks.Length >= 3 Then
                            Dim px As Double, py As Double
                            ParseDouble(toks(1), px) : ParseDouble(toks(2), py)
                            wall.Centerline.Add(New PointF(CSng(px), CSng(py)))
                        End If
                    End If
                Next
                ' With fewer than two valid points the original line or polyline is kept.
                Return If(wall.Centerline.Count >= 2, CType(wall, EntityBase), baseEnt)

            Case "PORTA1", "PORTA2"
                ' XDATA: PORTA1/PORTA2:InsX:InsY:DirX:DirY:WallWidth:Height:DoorWidth:Hinge
                If pp.Length < 9 Then Return baseEnt
                Dim px As Double, py As Double, dx As Double, dy As Double
                Dim ww As Double, dh As Double, dw As Double, hg As Boolean
                ParseDouble(pp(1), px) : ParseDouble(pp(2), py)
                ParseDouble(pp(3), dx) : ParseDouble(pp(4), dy)
                ParseDouble(pp(5), ww) : ParseDouble(pp(6), dh) : ParseDouble(pp(7), dw)
                ' Only the exact string 1 means hinge on the left; any other value, including an
                ' empty one, gives False.
                hg = (pp(8) = "1")
                Dim door As New DoorEntity() With {
                    .Handle = baseEnt.Handle, .Layer = baseEnt.Layer,
                    .EntityColor = baseEnt.EntityColor,
                    .InsertionPoint = New PointF(CSng(px), CSng(py)),
                    .WallDirX = CSng(dx), .WallDirY = CSng(dy),
                    .WallWidth = ww, .DoorHeight = dh, .DoorWidth = dw,
                    .HingeOnLeft = hg}
                ' PORTA2 gives a double leaf and PORTA1 a single leaf. The type is set after
                ' construction.
                door.Type = If(pp(0) = "PORTA2", DoorType.DoubleLeaf, DoorType.SingleLeaf)
                Return door

            Case "FINESTRA"
                ' XDATA: FINESTRA:InsX:InsY:DirX:DirY:WallWidth:Sill:WinHeight:WinWidth
                If pp.Length < 9 Then Return baseEnt
                Dim px As Double, py As Double, dx As Double, dy As Double
                Dim ww As Double, sl As Double, wh As Double, ww2 As Double
                ParseDouble(pp(1), px) : ParseDouble(pp(2), py)
                ParseDouble(pp(3), dx) : ParseDouble(pp(4), dy)
                ParseDouble(pp(5), ww) : ParseDouble(pp(6), sl)
                ParseDouble(pp(7), wh) : ParseDouble(pp(8), ww2)
                Return New WindowEntity() With {
                    .Handle = baseEnt.Handle, .Layer = baseEnt.Layer,
                    .EntityColor = baseEnt.EntityColor,
                    .InsertionPoint = New PointF(CSng(px), CSng(py)),
                    .WallDirX = CSng(dx), .WallDirY = CSng(dy),
                    .WallWidth = ww, .SillHeight = sl,
                    .WindowHeight = wh, .WindowWidth = ww2}

            ' Unknown tags keep the entity as read from the DXF.
            Case Else : Return baseEnt
        End Select
    End Function

    ''' <summary>
    ''' Reads the start point (10/20/30), the end point (11/21/31) and XDATA strings for
    ''' PostProcessXData. Missing coordinates default to 0, so a LINE without code 11 runs to the
    ''' origin.
    ''' </summary>
    Private Function ReadLine() As LineEntity
        Dim x1 As Double = 0, y1 As Double = 0, z1 As Double = 0
        Dim x2 As Double = 0, y2 As Double = 0, z2 As Double = 0
        Dim layerName As String = "0", handleStr As String = ""
        Dim colorIdx As Integer = 256
        Dim hideFlag As Integer = 0
        While _pos < _lines.Length
            Dim savedPos As Integer = _pos
            Dim code As Integer = 0
            Dim value As String = ""
            If Not ReadPair(code, value) Then Return Nothing
            If code = 0 Then _pos = savedPos : Exit While
            Select Case code
                Case 5  : handleStr = value
                Case 8  : layerName = value
                Case 62 : Integer.TryParse(value.Trim(), colorIdx)
                Case 67 : Integer.TryParse(value.Trim(), hideFlag)
                Case 10 : ParseDouble(value, x1)
                Case 20 : ParseDouble(value, y1)
                Case 30 : ParseDouble(value, z1)
                Case 11 : ParseDouble(value, x2)
                Case 21 : ParseDouble(value, y2)
                Case 31 : ParseDouble(value, z2)
                ' Each code 1001 replaces the application name, but 1000 values from all groups go
                ' into one list. Values of a second application therefore follow those of the
                ' first, and only the last name is kept.
                Case 1001 : _xdataApp = value.Trim()
                Case 1000 : _xdataValues.Add(value.Trim())
            End Select
        End While
        If hideFlag = 1 Then Return Nothing
        ' The XY endpoints are single precision, while StartZ and EndZ keep double precision.
        Dim ln As New LineEntity(New PointF(CSng(x1), CSng(y1)), New PointF(CSng(x2), CSng(y2))) With {
            .Handle = handleStr, .Layer = layerName,
            .EntityColor = If(colorIdx = 256 OrElse colorIdx = 0, Color.White, AciToColor(colorIdx)),
            .StartZ = z1, .EndZ = z2
        }
        Return ln
    End Function

    ''' <summary>True when the OCS normal vector is clearly different from the
    ''' default +Z (0,0,1).  Use a small epsilon so rounding noise written by
    ''' third‑party exporters doesn't push every arc/ellipse into the OCS path.</summary>
    Private Shared Function IsNonDefaultExtrusion(nx As Double, ny As Double,
                                                  nz As Double) As Boolean
        ' Tolerance is one millionth per component. For example, (0, 0, 0.9999995) counts as
        ' default, while (0, 0, -1) does not.
        Const EPS As Double = 0.000001
        Return Math.Abs(nx) > EPS OrElse Math.Abs(ny) > EPS OrElse Math.Abs(nz - 1.0) > EPS
    End Function

    ''' <summary>Computes an arbitrary‑axis coordinate system from an extrusion
    ''' (normal) vector and exposes its basis vectors.</summary>
    Private Shared Sub OcsAxes(normX As Double, normY As Double, normZ As Double,
                               ByRef nx As Double, ByRef ny As Double, ByRef nz As Double,
                               ByRef axX As Double, ByRef axY As Double, ByRef axZ As Double,
                               ByRef ayX As Double, ByRef ayY As Double, ByRef ayZ As Double)
        ' A near-zero normal cannot define a plane, so the world axes are returned and points pass
        ' through unchanged.
        Dim mag As Double = Math.Sqrt(normX * normX + normY * normY + normZ * normZ)
        If mag < 0.000000001 Then
            nx = 0 : ny = 0 : nz = 1
            axX = 1 : axY = 0 : axZ = 0
            ayX = 0 : ayY = 1 : ayZ = 0
            Return
        End If
        ' Normalising makes a normal such as (0,0,5) give the same axes as (0,0,1).
        nx = normX / mag : ny = normY / mag : nz = normZ / mag
        ' Arbitrary axis algorithm:
        '   if |Nx| < 1/64 and |Ny| < 1/64 then Ax = (0,1,0) × N = (Nz, 0, −Nx)
        '   else                               Ax = (0,0,1) × N = (−Ny, Nx, 0)
        ' Ax is then normalised and Ay = N × Ax.
        If Math.Abs(nx) < 1.0 / 64.0 AndAlso Math.Abs(ny) < 1.0 / 64.0 Then
            axX = nz
            axY = 0
            axZ = -nx
        Else
            axX = -ny
            axY = nx
            axZ = 0
        End If
        ' Normalise Ax
        Dim axMag As Double = Math.Sqrt(axX * axX + axY * axY + axZ * axZ)
        ' axMag cannot be zero here. In the first branch Nx and Ny are tiny, so |Nz| is close to
        ' 1; in the second branch at least one of Nx and Ny is 1/64 or more.
        axX /= axMag : axY /= axMag : axZ /= axMag
        ' Ay = N × Ax
        ayX = ny * axZ - nz * axY
        ayY = nz * axX - nx * axZ
        ayZ = nx * axY - ny * axX
    End Sub

    ''' <summary>Transforms an OCS point (ocsX, ocsY, ocsZ) defined by a normal
    ''' vector to world coordinates.</summary>
    Private Shared Sub OcsToWcs(ocsX As Double, ocsY As Double, ocsZ As Double,
                                normX As Double, normY As Double, normZ As Double,
                                ByRef wx As Double, ByRef wy As Double, ByRef wz As Double)
        Dim nx As Double, ny As Double, nz As Double
        Dim axX As Double, axY As Double, axZ As Double
        Dim ayX As Double, ayY As Double, ayZ As Double
        OcsAxes(normX, normY, normZ, nx, ny, nz, axX, axY, axZ, ayX, ayY, ayZ)
        ' World point = x*Ax + y*Ay + z*N. With N = (0,0,-1), the OCS point (3, 4, 2) maps to (-3,
        ' 4, -2).
        wx = ocsX * axX + ocsY * ayX + ocsZ * nx
        wy = ocsX * axY + ocsY * ayY + ocsZ * ny
        wz = ocsX * axZ + ocsY * ayZ + ocsZ * nz
    End Sub

    ''' <summary>Tessellates an arc (circle or arc with start/end angle) in OCS
    ''' and transforms it to world coordinates as a Wire3DEntity.</summary>
    Private Shared Function TessellateOcsArc(cx As Double, cy As Double, cz As Double,
                                             radius As Double, startDeg As Double,
                                             endDeg As Double, normX As Double,
                                             normY As Double, normZ As Double,
                                             layer As String, handle As String,
                                             color As Color) As Wire3DEntity
        ' The center and elevation cz are OCS values. Every sampled point is moved to world space,
        ' and consecutive points become edges of one Wire3DEntity.
        Dim startRad As Double = startDeg * Math.PI / 180.0
        Dim sweepRad As Double = endDeg * Math.PI / 180.0 - startRad
        ' Sweep runs counter-clockwise and wraps when it is not positive. Start 270 with end 90
        ' gives 180 degrees, and equal angles give a full circle.
        If sweepRad <= 0 Then sweepRad += 2 * Math.PI
        ' About 72 segments per full turn, with a minimum of 8. A full circle gets 72 edges, a
        ' 90-degree arc 18, and a 30-degree arc 8 instead of 6.
        Dim segs As Integer = Math.Max(8, CInt(72.0 * sweepRad / (2 * Math.PI)))
        Dim w3d As New Wire3DEntity() With {.Layer = layer, .Handle = handle, .EntityColor = color}
        ' Transform start point, then each subsequent point, adding edges
        Dim sx As Double, sy As Double, sz As Double
        OcsToWcs(cx + radius * Math.Cos(startRad), cy + radius * Math.Sin(startRad), cz,
                 normX, normY, normZ, sx, sy, sz)
        For i As Integer = 1 To segs
            Dim ang As Double = startRad + sweepRad * i / segs
            Dim ex As Double, ey As Double, ez As Double
            OcsToWcs(cx + radius * Math.Cos(ang), cy + radius * Math.Sin(ang), cz,
                     normX, normY, normZ, ex, ey, ez)
            ' Each edge starts where the previous one ended. For a full circle the last point
            ' lands on the first, up to rounding, which closes the loop.
            w3d.AddEdge(sx, sy, sz, ex, ey, ez)
            sx = ex : sy = ey : sz = ez
        Next
        Return w3d
    End Function

    ''' <summary>Tessellates an ellipse with a 3D major axis or non-default
    ''' extrusion and returns a Wire3DEntity whose edges form the loop (or arc)
    ''' in world space.
    ''' <para>The minor axis direction is derived as
    ''' <code>min_dir = cross(N, major_dir)</code>, normalised and scaled by
    ''' |major| × ratio.</para></summary>
    Private Shared Function TessellateEllipse3D(cx As Double, cy As Double, cz As Double,
                                                majX As Double, majY As Double,
                                                majZ As Double, ratio As Double,
                                                startParam As Double, endParam As Double,
                                                normX As Double, normY As Double,
                                                normZ As Double,
                                                layer As String, handle As String,
                                                color As Color) As Wire3DEntity
        ' min_dir = cross(N, major_dir)
        Dim minDirX As Double = normY * majZ - normZ * majY
        Dim minDirY As Double = normZ * majX - normX * majZ
        Dim minDirZ As Double = normX * majY - normY * majX
        ' Length of the cross product of the normal and the major axis. It is zero when the two
        ' are parallel.
        Dim minDirMag As Double = Math.Sqrt(minDirX * minDirX + minDirY * minDirY + minDirZ * minDirZ)
        Dim majMag As Double = Math.Sqrt(majX * majX + majY * majY + majZ * majZ)
        ' Without a minor direction, Nothing tells ReadEllipse to fall back to a flat
        ' EllipseEntity.
        If minDirMag < 0.000000001 OrElse majMag < 0.000000001 Then Return Nothing
        ' min_vec = cross(N, major_dir) * (|major| * ratio / |cross(N, major)|)
        Dim minAxisMag As Double = majMag * ratio
        minDirX = (minDirX / minDirMag) * minAxisMag
        minDirY = (minDirY / minDirMag) * minAxisMag
        minDirZ = (minDirZ / minDirMag) * minAxisMag
        ' Parameters are in radians, unlike the degree-based arc functions. A non-positive sweep
        ' gains a full turn.
        Dim sweepRad As Double = endParam - startParam
        If sweepRad <= 0 Then sweepRad += 2 * Math.PI
        ' Same density as arcs: about 72 segments per full turn, at least 8.
        Dim segs As Integer = Math.Max(8, CInt(72.0 * sweepRad / (2 * Math.PI)))
        Dim w3d As New Wire3DEntity() With {.Layer = layer, .Handle = handle, .EntityColor = color}
        Dim cosS As Double = Math.Cos(startParam)
        Dim sinS As Double = Math.Sin(startParam)
        ' Points follow center + major*cos(t) + minor*sin(t). Parameter 0 sits at the tip of the
        ' major axis.
        Dim sx As Double = cx + majX * cosS + minDirX * sinS
        Dim sy As Double = cy + majY * cosS + minDirY * sinS
        Dim sz As Double = cz + majZ * cosS + minDirZ * sinS
        For i As Integer = 1 To segs
            Dim ang As Double = startParam + sweepRad * i / segs
            Dim cosA As Double = Math.Cos(ang)
            Dim sinA As Double = Math.Sin(ang)
            Dim ex As Double = cx + majX * cosA + minDirX * sinA
            Dim ey As Double = cy + majY * cosA + minDirY * sinA
            Dim ez As Double = cz + majZ * cosA + minDirZ * sinA
            w3d.AddEdge(sx, sy, sz, ex, ey, ez)
            sx = ex : sy = ey : sz = ez
        Next
        Return w3d
    End Function

    ''' <summary>
    ''' Missing radius defaults to 1. A circle whose extrusion normal is not +Z becomes a 72-edge
    ''' Wire3DEntity in world space; any other becomes a CircleEntity with its elevation in CenterZ.
    ''' </summary>
    Private Function ReadCircle() As EntityBase
        Dim cx As Double = 0, cy As Double = 0, cz As Double = 0, r As Double = 1
        Dim layerName As String = "0", handleStr As String = ""
        Dim colorIdx As Integer = 256
        Dim hideFlag As Integer = 0
        Dim nx As Double = 0, ny As Double = 0, nz As Double = 1
        While _pos < _lines.Length
            Dim savedPos As Integer = _pos
            Dim code As Integer = 0
            Dim value As String = ""
            If Not ReadPair(code, value) Then Return Nothing
            If code = 0 Then _pos = savedPos : Exit While
            Select Case code
                Case 5  : handleStr = value
                Case 8  : layerName = value
                Case 62 : Integer.TryParse(value.Trim(), colorIdx)
                Case 67 : Integer.TryParse(value.Trim(), hideFlag)
                Case 10 : ParseDouble(value, cx)
                Case 20 : ParseDouble(value, cy)
                Case 30 : ParseDouble(value, cz)
                Case 40 : ParseDouble(value, r)
                Case 210 : ParseDouble(value, nx)
                Case 220 : ParseDouble(value, ny)
                Case 230 : ParseDouble(value, nz)
            End Select
        End While
        If hideFlag = 1 Then Return Nothing
        Dim col As Color = If(colorIdx = 256 OrElse colorIdx = 0, Color.White, AciToColor(colorIdx))
        ' In this case the center and elevation are OCS values, so they go through
        ' TessellateOcsArc instead of being used as world coordinates.
        If IsNonDefaultExtrusion(nx, ny, nz) Then
            Return TessellateOcsArc(cx, cy, cz, r, 0, 360, nx, ny, nz,
                                    layerName, handleStr, col)
        End If
        Dim circ As New CircleEntity(New PointF(CSng(cx), CSng(cy)), r) With {
            .Handle = handleStr, .Layer = layerName,
            .EntityColor = col, .CenterZ = cz
        }
        Return circ
    End Function

    ''' <summary>
    ''' Angles are in degrees (codes 50/51) and default to 0 and 90 when missing. A non-default
    ''' normal leads to the same OCS tessellation as for circles; otherwise an ArcEntity keeps the
    ''' angles unchanged.
    ''' </summary>
    Private Function ReadArc() As EntityBase
        Dim cx As Double = 0, cy As Double = 0, cz As Double = 0
        Dim radius As Double = 1, startDeg As Double = 0, endDeg As Double = 90
        Dim layerName As String = "0", handleStr As String = ""
        Dim colorIdx As Integer = 256, hideFlag As Integer = 0
        Dim nx As Double = 0, ny As Double = 0, nz As Double = 1
        While _pos < _lines.Length
            Dim savedPos As Integer = _pos
            Dim code As Integer = 0, value As String = ""
            If Not ReadPair(code, value) Then Return Nothing
            If code = 0 Then _pos = savedPos : Exit While
            Select Case code
                Case 5  : handleStr = value
                Case 8  : layerName = value
                Case 62 : Integer.TryParse(value.Trim(), colorIdx)
                Case 67 : Integer.TryParse(value.Trim(), hideFlag)
                Case 10 : ParseDouble(value, cx)
                Case 20 : ParseDouble(value, cy)
                Case 30 : ParseDouble(value, cz)
                Case 40 : ParseDouble(value, radius)
                Case 50 : ParseDouble(value, startDeg)
                Case 51 : ParseDouble(value, endDeg)
                Case 210 : ParseDouble(value, nx)
                Case 220 : ParseDouble(value, ny)
                Case 230 : ParseDouble(value, nz)
            End Select
        End While
        If hideFlag = 1 Then Return Nothing
        Dim col As Color = If(colorIdx = 256 OrElse colorIdx = 0, Color.White, AciToColor(colorIdx))
        If IsNonDefaultExtrusion(nx, ny, nz) Then
            Return TessellateOcsArc(cx, cy, cz, radius, startDeg, endDeg, nx, ny, nz,
                                    layerName, handleStr, col)
        End If
        Dim arc As New ArcEntity(New PointF(CSng(cx), CSng(cy)), radius, startDeg, endDeg) With {
            .Handle = handleStr, .Layer = layerName,
            .EntityColor = col, .CenterZ = cz
        }
        Return arc
    End Function

    ''' <summary>
    ''' Reads the center (10/20/30), the major-axis vector relative to the center (11/21/31), the
    ''' ratio (40) and the start/end parameters in radians (41/42). The defaults describe a full
    ''' ellipse with a unit major axis along X.
    ''' </summary>
    Private Function ReadEllipse() As EntityBase
        Dim cx As Double = 0, cy As Double = 0, cz As Double = 0
        Dim majX As Double = 1, majY As Double = 0, majZ As Double = 0
        Dim ratio As Double = 1, startP As Double = 0, endP As Double = 2 * Math.PI
        Dim layerName As String = "0", handleStr As String = ""
        Dim colorIdx As Integer = 256, hideFlag As Integer = 0
        Dim nx As Double = 0, ny As Double = 0, nz As Double = 1
        While _pos < _lines.Length
            Dim savedPos As Integer = _pos
            Dim code As Integer = 0, value As String = ""
            If Not ReadPair(code, value) Then Return Nothing
            If code = 0 Then _pos = savedPos : Exit While
            Select Case code
                Case 5  : handleStr = value
                Case 8  : layerName = value
                Case 62 : Integer.TryParse(value.Trim(), colorIdx)
                Case 67 : Integer.TryParse(value.Trim(), hideFlag)
                Case 10 : ParseDouble(value, cx)
                Case 20 : ParseDouble(value, cy)
                Case 30 : ParseDouble(value, cz)
                Case 11 : ParseDouble(value, majX)
                Case 21 : ParseDouble(value, majY)
                Case 31 : ParseDouble(value, majZ)
                Case 40 : ParseDouble(value, ratio)
                Case 41 : ParseDouble(value, startP)
                Case 42 : ParseDouble(value, endP)
                Case 210 : ParseDouble(value, nx)
                Case 220 : ParseDouble(value, ny)
                Case 230 : ParseDouble(value, nz)
            End Select
        End While
        If hideFlag = 1 Then Return Nothing
        Dim col As Color = If(colorIdx = 256 OrElse colorIdx = 0, Color.White, AciToColor(colorIdx))
        ' Ellipses with a Z component in the major axis or a non-default
        ' extrusion are tessellated in 3D.
        If Math.Abs(majZ) > 0.000000001 OrElse IsNonDefaultExtrusion(nx, ny, nz) Then
            ' A tilted major axis or a non-default normal asks for a 3D wire. When
            ' TessellateEllipse3D cannot build one, the flat ellipse below is returned instead.
            Dim w3d As Wire3DEntity = TessellateEllipse3D(cx, cy, cz,
                majX, majY, majZ, ratio, startP, endP,
                nx, ny, nz, layerName, handleStr, col)
            If w3d IsNot Nothing Then Return w3d
        End If
        ' The flat ellipse keeps only the X and Y of the major axis; CenterZ carries the
        ' elevation.
        Dim ell As New EllipseEntity(New PointF(CSng(cx), CSng(cy)),
                                     majX, majY, ratio, startP, endP) With {
            .Handle = handleStr, .Layer = layerName,
            .EntityColor = col, .CenterZ = cz
        }
        Return ell
    End Function

    ''' <summary>
    ''' Collects vertices from 10/20 pairs with one bulge (42) each, the closed flag (bit 1 of code
    ''' 70), the elevation (38) and the normal. The result is a filled circle for the two-vertex
    ''' bulge circle. Otherwise it is a PolylineEntity whose arc segments are expanded into points
    ''' and which is moved to world space when the normal is not +Z. Its XDATA values are left for
    ''' PostProcessXData.
    ''' </summary>
    Private Function ReadLwPolyline() As EntityBase
        Dim pts As New List(Of PointF)()
        Dim bulges As New List(Of Double)()
        Dim closed As Boolean = False
        Dim layerName As String = "0", handleStr As String = ""
        Dim colorIdx As Integer = 256
        Dim hideFlag As Integer = 0
        ' A vertex is added when its Y (code 20) arrives; curX holds the X until then.
        Dim curX As Double? = Nothing  ' Nothing = waiting for X
        ' OCS (Arbitrary Axis) — normal vector and constant Z elevation
        Dim constZ As Double = 0
        Dim nx As Double = 0, ny As Double = 0, nz As Double = 1
        While _pos < _lines.Length
            Dim savedPos As Integer = _pos
            Dim code As Integer = 0
            Dim value As String = ""
            If Not ReadPair(code, value) Then Exit While
            If code = 0 Then _pos = savedPos : Exit While
            Dim v As Double = 0
            Select Case code
                Case 5  : handleStr = value
                Case 8  : layerName = value
                Case 62 : Integer.TryParse(value.Trim(), colorIdx)
                Case 67 : Integer.TryParse(value.Trim(), hideFlag)
                Case 70
                    Dim fl As Integer = 0
                    Integer.TryParse(value.Trim(), fl)
                    ' Only bit 1 of code 70 is used; other bits are ignored.
                    closed = (fl And 1) <> 0
                Case 10
                    ' A second X before any Y means the previous vertex had no Y. It is kept with
                    ' Y = 0, so the vertex and bulge lists stay the same length.
                    If curX.HasValue Then
                        pts.Add(New PointF(CSng(curX.Value), 0.0F))
                        bulges.Add(0.0)
                    End If
                    ParseDouble(value, v)
                    curX = v
                Case 20
                    ParseDouble(value, v)
                    If curX.HasValue Then
                        pts.Add(New PointF(CSng(curX.Value), CSng(v)))
                        bulges.Add(0.0)
                        curX = Nothing
                    End If
                ' Code 38 is the one elevation shared by all vertices, in OCS.
                Case 38 : ParseDouble(value, constZ)
                ' Code 42 follows its vertex, so the bulge applies to the segment leaving the most
                ' recently added vertex. A 42 before any vertex is ignored.
                Case 42 : ParseDouble(value, v) : If bulges.Count > 0 Then bulges(bulges.Count - 1) = v
                Case 210 : ParseDouble(value, nx)
                Case 220 : ParseDouble(value, ny)
                Case 230 : ParseDouble(value, nz)
                ' XDATA is gathered here as in ReadLine, and ReadEntity passes the result to
                ' PostProcessXData.
                Case 1001 : _xdataApp = value.Trim()
                Case 1000 : _xdataValues.Add(value.Trim())
            End Select
        End While
        ' Flush the last vertex if code 20 never arrived (shouldn't happen
        ' in well-formed DXF, but guard against truncated lines).
        If curX.HasValue Then
            pts.Add(New PointF(CSng(curX.Value), 0.0F))
            bulges.Add(0.0)
        End If
        ' The code 67 check comes after the whole entity is read, so its pairs are consumed either
        ' way.
        If hideFlag = 1 Then Return Nothing
        Dim col As Color = If(colorIdx = 256 OrElse colorIdx = 0, Color.White, AciToColor(colorIdx))
        Dim ocsNonZero As Boolean = IsNonDefaultExtrusion(nx, ny, nz)

        ' A closed 2-vertex LWPOLYLINE with bulge ±1 on both segments is a full
        ' circle: read it as a filled circle.
        If Not ocsNonZero AndAlso closed AndAlso pts.Count = 2 AndAlso
            Math.Abs(Math.Abs(bulges(0)) - 1.0) < 0.05 AndAlso
            Math.Abs(Math.Abs(bulges(1)) - 1.0) < 0.05 Then
            ' Example: vertices (0,0) and (10,0) with bulges 1 and 1 give center (5,0) and radius
            ' 5. Bulges such as 0.96 still qualify, and the signs are not compared.
            Dim cx As Single = (pts(0).X + pts(1).X) / 2
            Dim cy As Single = (pts(0).Y + pts(1).Y) / 2
            Dim dx As Single = pts(1).X - pts(0).X
            Dim dy As Single = pts(1).Y - pts(0).Y
            Dim r As Double = Math.Sqrt(dx * dx + dy * dy) / 2
            ' Elevation from code 38 is not applied to this circle.
            Return New CircleEntity(New PointF(cx, cy), r) With {
                .Handle = handleStr, .Layer = layerName,
                .EntityColor = col, .IsFilled = True
            }
        End If

        ' If any vertex carries a non‑zero bulge, tessellate the segment
        ' arcs into the polyline.
        Dim hasBulge As Boolean = bulges.Exists(Function(b As Double) Math.Abs(b) > 0.001)
        Dim outList As List(Of PointF)
        ' Bulges within 0.001 of zero count as straight segments.
        If hasBulge Then
            outList = New List(Of PointF)()
            For i As Integer = 0 To pts.Count - 1
                outList.Add(pts(i))
                Dim b As Double = bulges(i)
                If Math.Abs(b) > 0.001 Then
                    ' j wraps to 0 for the closing segment of a closed polyline.
                    Dim j As Integer = (i + 1) Mod pts.Count
                    ' For open polylines the last vertex has no outgoing arc
                    ' regardless of the stored bulge value.  For closed
                    ' polylines pts(Count-1)→pts(0) is a real segment.
                    If closed OrElse i <> pts.Count - 1 Then
                        ' Each arc gets 12 segments regardless of its size. The returned list
                        ' begins with pts(i) and ends on pts(j); that last point is removed
                        ' because pts(j) is added on its own iteration.
                        Dim arcPts = BulgeToArcPoints(pts(i), pts(j), b, 12)
                        If arcPts.Count > 1 Then
                            arcPts.RemoveAt(arcPts.Count - 1)
                            outList.AddRange(arcPts)
                        End If
                    End If
                End If
            Next
        Else
            ' Without bulges the read list is used as it is.
            outList = pts
        End If

        ' The elevation enters as the OCS z of every point, so after the transform each vertex has
        ' its own world Z in VertexZList.
        If ocsNonZero Then
            ' Transform OCS→WCS
            Dim wcsPts As New List(Of PointF)()
            Dim wcsZs As New List(Of Double)()
            For Each p In outList
                Dim wx As Double, wy As Double, wz As Double
                OcsToWcs(p.X, p.Y, constZ, nx, ny, nz, wx, wy, wz)
                wcsPts.Add(New PointF(CSng(wx), CSng(wy)))
                wcsZs.Add(wz)
            Next
            ' The XY of the world points become the polyline vertices, and VertexZList gets one
            ' entry per vertex.
            Dim polyWcs As New PolylineEntity(wcsPts, closed) With {
                .Handle = handleStr, .Layer = layerName,
                .EntityColor = col
            }
            polyWcs.VertexZList.AddRange(wcsZs)
            Return polyWcs
        End If

        Dim poly As New PolylineEntity(outList, closed)
        poly.Handle = handleStr
        poly.Layer = layerName
        poly.EntityColor = col
        ' Preserve elevation from DXF
        If constZ <> 0 Then
            For i As Integer = 0 To outList.Count - 1
                poly.VertexZList.Add(constZ)
            Next
        End If
        Return poly
    End Function

    ''' <summary>
    ''' Converts two polyline points and a bulge factor into a list of arc points.
    ''' Bulge = tan(ArcAngle / 4).  Positive bulge goes counter-clockwise,
    ''' negative clockwise.
    ''' Returns the first point followed by the arc samples up to the second
    ''' point.  Caller should remove the last element if flanking another segment.
    ''' </summary>
    Private Shared Function BulgeToArcPoints(p1 As PointF, p2 As PointF, bulge As Double,
                                             segments As Integer) As List(Of PointF)
        Dim arcPts As New List(Of PointF)()
        arcPts.Add(p1)
        Dim dx As Double = p2.X - p1.X
        Dim dy As Double = p2.Y - p1.Y
        Dim d As Double = Math.Sqrt(dx * dx + dy * dy)
        If d < 0.0001 Then
            ' Degenerate segment (coincident points) — bypass arc tessellation
            ' to avoid division by zero in the radius/center calculations.
            arcPts.Add(p2)
            Return arcPts
        End If
        ' The bulge is the tangent of a quarter of the included angle. Bulge 1 gives 180 degrees
        ' and bulge 0.5 about 106 degrees, and the sign of the angle sets the turning direction.
        Dim angle As Double = 4.0 * Math.Atan(bulge)
        Dim chord As Double = d / 2.0
        ' Radius comes from the half-chord and the half-angle. With p1 = (0,0), p2 = (10,0) and
        ' bulge 1, a half-chord of 5 over sin 90 degrees gives radius 5.
        Dim radius As Double = Math.Abs(chord / Math.Sin(angle / 2.0))
        Dim midX As Double = (p1.X + p2.X) / 2.0
        Dim midY As Double = (p1.Y + p2.Y) / 2.0
        ' Unit normal to the chord, pointing to the left of p1→p2.
        Dim nx As Double = -dy / d
        Dim ny As Double = dx / d
        ' Distance from the chord midpoint to the center. Max guards against tiny negative values
        ' from rounding, such as for a semicircle.
        Dim dist As Double = Math.Sqrt(Math.Max(0.0, radius * radius - chord * chord))
        ' The side of the chord on which the center lies depends on the bulge sign and on whether
        ' the arc is less or more than a semicircle. Bulge 0.5 puts the center left of p1→p2, and
        ' bulge 2 puts it to the right.
        Dim sgn As Double = If(Math.Abs(bulge) < 1.0, -Math.Sign(bulge), Math.Sign(bulge))
        Dim centerX As Double = midX - sgn * nx * dist
        Dim centerY As Double = midY - sgn * ny * dist
        ' Samples start at p1's angle around the center and advance by the signed included angle.
        ' In the bulge-1 example the center is (5,0), the start angle is 180 degrees and the
        ' middle sample is (5,-5), so the arc passes below the chord counter-clockwise.
        Dim startAngle As Double = Math.Atan2(p1.Y - centerY, p1.X - centerX)
        For i As Integer = 1 To segments
            Dim t As Double = CDbl(i) / segments
            Dim a As Double = startAngle + t * angle
            arcPts.Add(New PointF(
                CSng(centerX + radius * Math.Cos(a)),
                CSng(centerY + radius * Math.Sin(a))))
        Next
        Return arcPts
    End Function

    ''' <summary>
    ''' Reads a POLYLINE header, then its VERTEX records until SEQEND. With bit 64 set in code 70,
    ''' the vertices describe a face mesh, and each face becomes a Wire3DEntity handed over through
    ''' _pendingEntities. Otherwise the position vertices form one PolylineEntity.
    ''' </summary>
    Private Function ReadPolyline() As PolylineEntity
        Dim layerName As String = "0", handleStr As String = ""
        Dim closed As Boolean = False
        Dim colorIdx As Integer = 256
        Dim hideFlag As Integer = 0
        Dim polyFlags As Integer = 0
        ' POLYLINE header
        While _pos < _lines.Length
            Dim savedPos As Integer = _pos
            Dim code As Integer = 0, value As String = ""
            If Not ReadPair(code, value) Then Exit While
            ' The header ends at the first code 0 (normally VERTEX), which is rewound so the
            ' vertex loop reads it.
            If code = 0 Then _pos = savedPos : Exit While
            Select Case code
                Case 5  : handleStr = value
                Case 8  : layerName = value
                Case 62 : Integer.TryParse(value.Trim(), colorIdx)
                Case 67 : Integer.TryParse(value.Trim(), hideFlag)
                Case 70
                    Integer.TryParse(value.Trim(), polyFlags)
                    closed = (polyFlags And 1) <> 0
            End Select
        End While
        ' Bit 64 of the header flags selects the face-mesh branch below.
        Dim is3DMesh As Boolean = (polyFlags And 64) <> 0
        Dim col As Color = If(colorIdx = 256 OrElse colorIdx = 0, Color.White, AciToColor(colorIdx))

        ' Collect vertices (need flags + indices for mesh)
        Dim verts As New List(Of PolyVertex)()
        While _pos < _lines.Length
            Dim code As Integer = 0, value As String = ""
            If Not ReadPair(code, value) Then Exit While
            ' Records other than VERTEX and SEQEND are passed over pair by pair.
            If code = 0 Then
                If value.Equals("SEQEND", StringComparison.OrdinalIgnoreCase) Then Exit While
                If value.Equals("VERTEX", StringComparison.OrdinalIgnoreCase) Then
                    Dim pv As New PolyVertex()
                    While _pos < _lines.Length
                        Dim savedPos As Integer = _pos
                        Dim c2 As Integer = 0
                        Dim v2 As String = ""
                        If Not ReadPair(c2, v2) Then Exit While
                        ' A vertex's own fields end at the next code 0, which the outer loop then
                        ' reads.
                        If c2 = 0 Then _pos = savedPos : Exit While
                        Select Case c2
                            Case 10 : ParseDouble(v2, pv.X)
                            Case 20 : ParseDouble(v2, pv.Y)
                            Case 30 : ParseDouble(v2, pv.Z)
                            Case 70 : Integer.TryParse(v2.Trim(), pv.Flags)
                            ' Codes 71 to 74 are face vertex indices; an index whose code is
                            ' absent stays 0.
                            Case 71 : Integer.TryParse(v2.Trim(), pv.I1)
                            Case 72 : Integer.TryParse(v2.Trim(), pv.I2)
                            Case 73 : Integer.TryParse(v2.Trim(), pv.I3)
                            Case 74 : Integer.TryParse(v2.Trim(), pv.I4)
                        End Select
                    End While
                    verts.Add(pv)
                End If
            End If
        End While

        ' Checked after SEQEND has been consumed, so a dropped polyline still leaves the stream
        ' aligned.
        If hideFlag = 1 Then Return Nothing

        ' ── Mesh polyline: build faces → Wire3DEntity ──
        If is3DMesh Then
            ' Position vertices (flag 64) in file order. Face indices refer to them starting from
            ' 1.
            Dim pm As New List(Of PolyVertex)
            For Each v In verts
                If (v.Flags And 64) <> 0 Then
                    pm.Add(v)
                End If
            Next

            Dim faceIdx As Integer = 0
            For Each vPN In verts
                ' Face records have flag 128 without 64. Every other vertex, including position
                ' vertices, is skipped here.
                If (vPN.Flags And 128) = 0 OrElse (vPN.Flags And 64) <> 0 Then Continue For

                ' The sign of an index is dropped; only its magnitude picks the vertex.
                Dim idxs() As Integer = {
                    Math.Abs(vPN.I1), Math.Abs(vPN.I2),
                    Math.Abs(vPN.I3), Math.Abs(vPN.I4)}

                Dim faceVerts As New List(Of PointF)
                Dim faceZs As New List(Of Double)
                For Each idx In idxs
                    ' An index of 0 ends the face, so a triangle uses I1 to I3 and leaves I4 at 0.
                    If idx = 0 Then Exit For
                    ' Indices beyond the number of position vertices are skipped without ending
                    ' the face.
                    If idx <= pm.Count Then
                        Dim fv As PolyVertex = pm(idx - 1)
                        faceVerts.Add(New PointF(CSng(fv.X), CSng(fv.Y)))
                        faceZs.Add(fv.Z)
                    End If
                Next
                ' A face with fewer than two resolvable vertices produces nothing and takes no
                ' face number.
                If faceVerts.Count < 2 Then Continue For

                Dim w3d As New Wire3DEntity()
                w3d.Layer = layerName
                w3d.EntityColor = col
                ' Each face gets its own handle: the polyline's handle plus _f and a running
                ' number, such as 3A_f0 and 3A_f1.
                w3d.Handle = handleStr & "_f" & faceIdx.ToString()
                faceIdx += 1
                Dim cnt As Integer = faceVerts.Count
                ' Edges go round the face and close back to the first vertex. A two-vertex face
                ' gets the same edge twice, in opposite directions.
                For j As Integer = 0 To cnt - 1
                    Dim nj As Integer = (j + 1) Mod cnt
                    Dim zj As Double = If(j < faceZs.Count, faceZs(j), 0.0)
                    Dim znj As Double = If(nj < faceZs.Count, faceZs(nj), 0.0)
                    w3d.AddEdge(faceVerts(j).X, faceVerts(j).Y, zj,
                                faceVerts(nj).X, faceVerts(nj).Y, znj)
                Next
                ' Only faces with three or more vertices also get a filled face; two-vertex faces
                ' stay wire-only.
                If cnt >= 3 Then
                    Dim fxs(cnt - 1) As Double
                    Dim fys(cnt - 1) As Double
                    Dim fzs(cnt - 1) As Double
                    For ii As Integer = 0 To cnt - 1
                        fxs(ii) = faceVerts(ii).X
                        fys(ii) = faceVerts(ii).Y
                        fzs(ii) = If(ii < faceZs.Count, faceZs(ii), 0.0)
                    Next
                    w3d.AddFace(fxs, fys, fzs)
                End If
                _pendingEntities.Add(w3d)
            Next
            ' The mesh itself returns Nothing. Its faces reach the entity list through
            ' _pendingEntities right after this call.
            Return Nothing
        End If

        ' ── 2D/3D polyline: skip vertices with flag bit 64 set ──
        Dim pts As New List(Of PointF)
        Dim vertZs As New List(Of Double)
        For Each v In verts
            ' Bit-64 vertices are mesh positions and are left out of a plain polyline.
            If (v.Flags And 64) <> 0 Then Continue For
            pts.Add(New PointF(CSng(v.X), CSng(v.Y)))
            vertZs.Add(v.Z)
        Next

        ' A POLYLINE without any usable vertex is dropped.
        If pts.Count = 0 Then Return Nothing

        Dim poly As New PolylineEntity(pts, closed)
        poly.Handle = handleStr
        poly.Layer = layerName
        poly.EntityColor = col
        ' Z values are kept only when at least one of them is non-zero.
        If vertZs.Exists(Function(z As Double) z <> 0) Then
            poly.VertexZList.AddRange(vertZs)
        End If
        Return poly
    End Function

    ''' <summary>
    ''' One VERTEX record: its position, its flags (code 70) and its face vertex indices (codes 71
    ''' to 74).
    ''' </summary>
    Private Structure PolyVertex
        Public X, Y, Z As Double
        Public Flags, I1, I2, I3, I4 As Integer
    End Structure

    ''' <summary>
    ''' Approximates a SPLINE by a polyline through its fit points when there are at least two,
    ''' otherwise through its control points. The curve itself is not evaluated. With fewer than two
    ''' points of either kind, the entity is dropped.
    ''' </summary>
    Private Function ReadSpline() As PolylineEntity
        Dim layerName As String = "0", handleStr As String = ""
        Dim colorIdx As Integer = 256
        Dim hideFlag As Integer = 0

        ' Control points (codes 10/20/30) and fit points (codes 11/21/31).
        ' The fit points are used when there are at least two of them,
        ' otherwise the control points.
        Dim ctrlPts As New List(Of PointF)
        Dim ctrlZs As New List(Of Double)
        Dim fitPts As New List(Of PointF)
        Dim fitZs As New List(Of Double)
        Dim cx As Double, cy As Double, cz As Double
        Dim hx As Double, hy As Double, hz As Double
        Dim curX As Boolean = False
        Dim curF As Boolean = False

        ' flushC stores the pending control point and resets Y and Z, so a point missing code 20
        ' or 30 gets 0 instead of the previous point's value. flushF does the same for fit points.
        Dim flushC As Action = Sub()
            If curX Then
                ctrlPts.Add(New PointF(CSng(cx), CSng(cy))) : ctrlZs.Add(cz)
                curX = False : cy = 0 : cz = 0
            End If
        End Sub
        Dim flushF As Action = Sub()
            If curF Then
                fitPts.Add(New PointF(CSng(hx), CSng(hy))) : fitZs.Add(hz)
                curF = False : hy = 0 : hz = 0
            End If
        End Sub

        While _pos < _lines.Length
            Dim savedPos As Integer = _pos
            Dim code As Integer = 0, value As String = ""
            If Not ReadPair(code, value) Then Exit While
            If code = 0 Then _pos = savedPos : Exit While
            Select Case code
                Case 5  : handleStr = value
                Case 8  : layerName = value
                Case 62 : Integer.TryParse(value.Trim(), colorIdx)
                Case 67 : Integer.TryParse(value.Trim(), hideFlag)
                ' A new code 10 first stores the point before it. Codes 20 and 30 apply only while
                ' a point is open.
                Case 10 : flushC() : ParseDouble(value, cx) : curX = True
                Case 20 : If curX Then ParseDouble(value, cy)
                Case 30 : If curX Then ParseDouble(value, cz)
                Case 11 : flushF() : ParseDouble(value, hx) : curF = True
                Case 21 : If curF Then ParseDouble(value, hy)
                Case 31 : If curF Then ParseDouble(value, hz)
            End Select
        End While
        ' The last control point and the last fit point are still pending when the loop ends.
        flushC() : flushF()

        If hideFlag = 1 Then Return Nothing
        Dim pts As List(Of PointF)
        Dim zs As List(Of Double)
        If fitPts.Count >= 2 Then
            pts = fitPts : zs = fitZs
        ElseIf ctrlPts.Count >= 2 Then
            pts = ctrlPts : zs = ctrlZs
        Else
            Return Nothing
        End If

        ' The result is always an open polyline; code 70 is not read.
        Dim spline As New PolylineEntity(pts, False)
        spline.Handle = handleStr
        spline.Layer = layerName
        spline.EntityColor = If(colorIdx = 256 OrElse colorIdx = 0, Color.White, AciToColor(colorIdx))
        If zs.Exists(Function(z As Double) z <> 0) Then spline.VertexZList.AddRange(zs)
        Return spline
    End Function

    ''' <summary>
    ''' Reads TEXT or MTEXT: position, height (default 2.5), rotation, content, justification and
    ''' style, plus XDATA for the label check in ReadEntity. MTEXT content is cleaned of formatting
    ''' codes, and its attachment point (71) is mapped to alignment. TEXT uses codes 72/73 and may
    ''' take its alignment point as the position.
    ''' </summary>
    Private Function ReadText(entityType As String) As TextEntity
        Dim x As Double = 0, y As Double = 0, ht As Double = 2.5
        Dim content As String = "", layerName As String = "0", handleStr As String = ""

        Dim rot As Double = 0, colorIdx As Integer = 256, hideF As Integer = 0
        Dim hJ As Integer = 0, vJ As Integer = 0, attach As Integer = 1
        Dim cpAx2 As Double = 0, cpAy2 As Double = 0, hasCpA As Boolean = False
        Dim styleName As String = ""
        ' MTEXT splits long content into code 3 chunks that come before the final code 1.
        Dim mtextPrefix As String = ""
        While _pos < _lines.Length
            Dim savedPos As Integer = _pos
            Dim code As Integer = 0, value As String = ""
            If Not ReadPair(code, value) Then Return Nothing
            If code = 0 Then _pos = savedPos : Exit While
            Select Case code
                Case 5  : handleStr = value
                Case 7  : styleName = value.Trim()
                Case 8  : layerName = value
                Case 62 : Integer.TryParse(value.Trim(), colorIdx)
                Case 67 : Integer.TryParse(value.Trim(), hideF)
                Case 10 : ParseDouble(value, x)
                Case 20 : ParseDouble(value, y)
                Case 40 : ParseDouble(value, ht)
                Case 50 : ParseDouble(value, rot)
                ' When code 71 is missing, attachment stays 1, top left.
                Case 71 : Integer.TryParse(value.Trim(), attach) ' MTEXT attach: 1=TL … 9=BR
                Case 72 : Integer.TryParse(value.Trim(), hJ)
                Case 73 : Integer.TryParse(value.Trim(), vJ)
                Case 11
                    ParseDouble(value, cpAx2)
                    hasCpA = True
                Case 21
                    ParseDouble(value, cpAy2)
                    hasCpA = True
                ' Chunks are kept in file order and join the content only when a code 1 follows.
                Case 3 : mtextPrefix &= value
                Case 1
                    ' Only the last code 1 value is kept; for MTEXT the code 3 chunks before it
                    ' are joined in front of it.
                    content = If(entityType.Equals("MTEXT", StringComparison.OrdinalIgnoreCase),
                                  CleanMText(mtextPrefix & value), value)
                ' XDATA application name; the label check in ReadEntity needs MINICAD.
                Case 1001 : _xdataApp = value.Trim()
                Case 1000 : _xdataValues.Add(value.Trim())
            End Select
        End While
        If hideF = 1 Then Return Nothing

        ' ── Map DXF justification to MiniCAD (halignment, valignment) ────
        Dim isMText As Boolean = entityType.Equals("MTEXT", StringComparison.OrdinalIgnoreCase)
        Dim halignment As Integer = 0, valignment As Integer = 0
        ' MTEXT and TEXT use different codes for the same result. halignment 0/1/2 means
        ' left/center/right, and valignment 0 to 3 means baseline/bottom/middle/top.
        If isMText Then
            ' MTEXT attachment point (1-9):  1=TL … 9=BR
            '   Col 0=Left, 1=Center, 2=Right; Row 3=Top, 2=Middle, 1=Bottom
            Select Case attach
                Case 1 : halignment = 0 : valignment = 3   ' TopLeft
                Case 2 : halignment = 1 : valignment = 3   ' TopCenter
                Case 3 : halignment = 2 : valignment = 3   ' TopRight
                Case 4 : halignment = 0 : valignment = 2   ' MiddleLeft
                Case 5 : halignment = 1 : valignment = 2   ' MiddleCenter
                Case 6 : halignment = 2 : valignment = 2   ' MiddleRight
                Case 7 : halignment = 0 : valignment = 1   ' BottomLeft
                Case 8 : halignment = 1 : valignment = 1   ' BottomCenter
                Case 9 : halignment = 2 : valignment = 1   ' BottomRight
                ' Unknown attachment values fall back to top left.
                Case Else : halignment = 0 : valignment = 3
            End Select
        Else
            ' TEXT justification, code 72:
            '   0 = Left, 1 = Center, 2 = Right, 3 = Aligned, 4 = Middle, 5 = Fit
            ' code 73: 0 = Baseline, 1 = Bottom, 2 = Middle, 3 = Top
            ' With a non-default justification the text is placed at the
            ' alignment point (code 11/21) instead of the insertion point.
            Select Case hJ
                Case 0          : halignment = 0          ' Left (default)
                Case 2          : halignment = 2          ' Right
                ' Aligned (3), Middle (4) and Fit (5) all map to centered.
                Case Else       : halignment = 1          ' Center
            End Select
            Select Case vJ
                Case 1 : valignment = 1                   ' Bottom
                Case 2 : valignment = 2                   ' Middle
                Case 3 : valignment = 3                   ' Top
                Case Else : valignment = 0                 ' Baseline (default)
            End Select
            ' Example: 72 = 1 and 73 = 2 with 11/21 present place a center-middle text at the
            ' alignment point. Left-baseline text, or text without 11/21, stays at 10/20, and
            ' MTEXT always stays at 10/20.
            If (hJ <> 0 OrElse vJ <> 0) AndAlso hasCpA Then x = cpAx2 : y = cpAy2
        End If
        Dim txt As New TextEntity(New PointF(CSng(x), CSng(y)), content, ht) With {
            .Handle = handleStr, .Layer = layerName, .RotationDeg = rot,
            .EntityColor = If(colorIdx = 256 OrElse colorIdx = 0, Color.White, AciToColor(colorIdx)),
            .HorizontalAlignment = halignment,
            .VerticalAlignment = valignment
        }
        ' ── Apply STYLE → font mapping ───────────────────────────
        Dim fontFile As String = Nothing
        ' The lookup finds only styles from a TABLES section read before this text; otherwise
        ' FontName keeps the TextEntity default.
        If Not String.IsNullOrEmpty(styleName) AndAlso
           _textStyles.TryGetValue(styleName, fontFile) Then
            txt.FontName = fontFile
        End If
        Return txt
    End Function

    ''' <summary>
    ''' Reads ATTRIB or ATTDEF like TEXT, with two differences: vertical justification comes from
    ''' code 74, and bit 1 of code 70 drops the entity. The text shown is the value (code 1), or the
    ''' tag (code 2) if there is no value. With neither, nothing is returned. Code 67 and XDATA are
    ''' not read here.
    ''' </summary>
    Private Function ReadAttrib() As TextEntity
        Dim x As Double = 0, y As Double = 0, ht As Double = 2.5
        Dim content As String = "", tag As String = "", layerName As String = "0", handleStr As String = ""
        Dim rot As Double = 0, colorIdx As Integer = 256, flags As Integer = 0
        Dim hJ As Integer = 0, vJ As Integer = 0
        Dim cpAx As Double = 0, cpAy As Double = 0
        Dim hasCpA As Boolean = False
        Dim styleName As String = ""
        While _pos < _lines.Length
            Dim savedPos As Integer = _pos
            Dim code As Integer = 0, value As String = ""
            If Not ReadPair(code, value) Then Return Nothing
            If code = 0 Then _pos = savedPos : Exit While
            Select Case code
                Case 5  : handleStr = value
                Case 7  : styleName = value.Trim()
                Case 8  : layerName = value
                Case 62 : Integer.TryParse(value.Trim(), colorIdx)
                Case 10 : ParseDouble(value, x)
                Case 20 : ParseDouble(value, y)
                Case 40 : ParseDouble(value, ht)
                Case 50 : ParseDouble(value, rot)
                Case 72 : Integer.TryParse(value.Trim(), hJ)
                Case 74 : Integer.TryParse(value.Trim(), vJ)
                Case 11
                    ParseDouble(value, cpAx)
                    hasCpA = True
                Case 21
                    ParseDouble(value, cpAy)
                    hasCpA = True
                Case 1  : content = value
                Case 2  : tag = value
                Case 70 : Integer.TryParse(value.Trim(), flags)
            End Select
        End While
        ' Bit 0 (value 1) = Hidden flag for ATTRIB
        If (flags And 1) <> 0 Then Return Nothing
        ' Prefer the value (code 1) over the tag name.
        Dim displayText As String = If(Not String.IsNullOrEmpty(content), content, tag)
        If String.IsNullOrEmpty(displayText) Then Return Nothing

        ' ── Map DXF justification to MiniCAD (halignment, valignment) ────
        Dim halignment As Integer = 0, valignment As Integer = 0
        Dim dxfX As Double = x, dxfY As Double = y
        Select Case hJ
            Case 0          : halignment = 0
            Case 2          : halignment = 2
            Case Else       : halignment = 1
        End Select
        Select Case vJ
            Case 1 : valignment = 1
            Case 2 : valignment = 2
            Case 3 : valignment = 3
            Case Else : valignment = 0
        End Select
        ' Same rule as TEXT: a non-default justification with an alignment point moves the text to
        ' that point.
        If (hJ <> 0 OrElse vJ <> 0) AndAlso hasCpA Then dxfX = cpAx : dxfY = cpAy
        Dim txt As New TextEntity(New PointF(CSng(dxfX), CSng(dxfY)), displayText, ht) With {
            .Handle = handleStr, .Layer = layerName, .RotationDeg = rot,
            .EntityColor = If(colorIdx = 256 OrElse colorIdx = 0, Color.White, AciToColor(colorIdx)),
            .HorizontalAlignment = halignment,
            .VerticalAlignment = valignment
        }
        ' The tag is kept alongside the text shown, whichever of value or tag was chosen.
        txt.AttributeTag = tag
        ' ── Apply STYLE → font mapping ───────────────────────────
        Dim fontFile As String = Nothing
        If Not String.IsNullOrEmpty(styleName) AndAlso
           _textStyles.TryGetValue(styleName, fontFile) Then
            txt.FontName = fontFile
        End If
        Return txt
    End Function

    ''' <summary>
    ''' Only the block name (2), handle, layer and color are read. The reference sits at (0,0) with
    ''' no scale or rotation set here, so the dimension's block geometry appears at its own
    ''' coordinates once ResolveBlocks links the name.
    ''' </summary>
    Private Function ReadDimension() As BlockReference
        ' A DIMENSION is read as a reference to its block.
        Dim blkName As String = "", layerName As String = "0", handleStr As String = ""
        Dim colorIdx As Integer = 256
        While _pos < _lines.Length
            Dim savedPos As Integer = _pos
            Dim code As Integer = 0, value As String = ""
            If Not ReadPair(code, value) Then Return Nothing
            If code = 0 Then _pos = savedPos : Exit While
            Select Case code
                Case 5  : handleStr = value
                Case 2  : blkName = value
                Case 8  : layerName = value
                Case 62 : Integer.TryParse(value.Trim(), colorIdx)
            End Select
        End While
        ' A DIMENSION without a block name has nothing to show and is dropped.
        If String.IsNullOrEmpty(blkName) Then Return Nothing
        Dim blk As New BlockReference(blkName, New PointF(0, 0)) With {
            .Handle = handleStr, .Layer = layerName,
            .EntityColor = If(colorIdx = 256 OrElse colorIdx = 0, Color.White, AciToColor(colorIdx))
        }
        Return blk
    End Function

    ''' <summary>Reads a SOLID (filled 3- or 4-corner polygon) and returns a
    ''' closed, filled <see cref="PolylineEntity"/>.</summary>
    Private Function ReadSolid() As PolylineEntity
        ' Corners come from codes 10 to 13, with 20 to 23 and 30 to 33. Without code 13 there is
        ' no fourth corner, and the solid is a triangle.
        Dim x1 As Double = 0, y1 As Double = 0, z1 As Double = 0
        Dim x2 As Double = 0, y2 As Double = 0, z2 As Double = 0
        Dim x3 As Double = 0, y3 As Double = 0, z3 As Double = 0
        Dim x4 As Double = 0, y4 As Double = 0, z4 As Double = 0
        Dim hasFour As Boolean = False
        Dim layerName As String = "0", handleStr As String = ""
        Dim colorIdx As Integer = 256
        Dim thickness As Double = 0
        Dim nx As Double = 0, ny As Double = 0, nz As Double = 1
        While _pos < _lines.Length
            Dim savedPos As Integer = _pos
            Dim code As Integer = 0, value As String = ""
            If Not ReadPair(code, value) Then Return Nothing
            If code = 0 Then _pos = savedPos : Exit While
            Select Case code
                Case 5  : handleStr = value
                Case 8  : layerName = value
                Case 62 : Integer.TryParse(value.Trim(), colorIdx)
                ' Code 38 is read as a Z offset added to every corner.
                Case 38 : ParseDouble(value, thickness)
                Case 10 : ParseDouble(value, x1)
                Case 20 : ParseDouble(value, y1)
                Case 30 : ParseDouble(value, z1)
                Case 11 : ParseDouble(value, x2)
                Case 21 : ParseDouble(value, y2)
                Case 31 : ParseDouble(value, z2)
                Case 12 : ParseDouble(value, x3)
                Case 22 : ParseDouble(value, y3)
                Case 32 : ParseDouble(value, z3)
                Case 13 : ParseDouble(value, x4) : hasFour = True
                Case 23 : ParseDouble(value, y4)
                Case 33 : ParseDouble(value, z4)
                Case 210 : ParseDouble(value, nx)
                Case 220 : ParseDouble(value, ny)
                Case 230 : ParseDouble(value, nz)
            End Select
        End While
        ' Corners in outline order 1, 2, 4, 3; code 38 is added to each vertex's Z.
        Dim pts As New List(Of PointF) From {
            New PointF(CSng(x1), CSng(y1)),
            New PointF(CSng(x2), CSng(y2))
        }
        Dim zList As New List(Of Double) From {z1 + thickness, z2 + thickness}
        ' The fourth corner goes before the third because SOLID stores its corners in a crossed
        ' order. Reading them as 1, 2, 3, 4 would give a bow-tie outline.
        If hasFour Then
            pts.Add(New PointF(CSng(x4), CSng(y4)))
            zList.Add(z4 + thickness)
        End If
        pts.Add(New PointF(CSng(x3), CSng(y3)))
        zList.Add(z3 + thickness)
        ' Transform OCS points to WCS via the extrusion normal
        If IsNonDefaultExtrusion(nx, ny, nz) Then
            ' With a non-default normal, the corners and their Z are OCS values and are moved to
            ' world space one by one, with the offset already in z.
            For i As Integer = 0 To pts.Count - 1
                Dim wx As Double, wy As Double, wz As Double
                OcsToWcs(pts(i).X, pts(i).Y, zList(i), nx, ny, nz, wx, wy, wz)
                pts(i) = New PointF(CSng(wx), CSng(wy))
                zList(i) = wz
            Next
        End If
        Dim poly As New PolylineEntity(pts, True)
        poly.Handle = handleStr
        poly.Layer = layerName
        poly.EntityColor = If(colorIdx = 256 OrElse colorIdx = 0, Color.White, AciToColor(colorIdx))
        ' Always filled. Z values are kept only if any of them is non-zero after the transform.
        poly.IsFilled = True
        ' Preserve elevation from DXF
        If zList.Exists(Function(z As Double) z <> 0) Then poly.VertexZList.AddRange(zList)
        Return poly
    End Function

    ''' <summary>
    ''' Builds a Wire3DEntity with the outline edges in order 1-2-3-4 and one face. Corners are used
    ''' as world coordinates, so no OCS transform applies. The non-corner codes listed below are
    ''' explicitly ignored.
    ''' </summary>
    Private Function Read3DFace() As Wire3DEntity
        Dim x1 As Double = 0, y1 As Double = 0, z1 As Double = 0
        Dim x2 As Double = 0, y2 As Double = 0, z2 As Double = 0
        Dim x3 As Double = 0, y3 As Double = 0, z3 As Double = 0
        Dim x4 As Double = 0, y4 As Double = 0, z4 As Double = 0
        Dim hasFour As Boolean = False
        Dim layerName As String = "0", handleStr As String = ""
        Dim colorIdx As Integer = 256
        While _pos < _lines.Length
            Dim savedPos As Integer = _pos
            Dim code As Integer = 0, value As String = ""
            If Not ReadPair(code, value) Then Return Nothing
            If code = 0 Then _pos = savedPos : Exit While
            Select Case code
                Case 5  : handleStr = value
                Case 8  : layerName = value
                Case 62 : Integer.TryParse(value.Trim(), colorIdx)
                Case 10 : ParseDouble(value, x1)
                Case 20 : ParseDouble(value, y1)
                Case 30 : ParseDouble(value, z1)
                Case 11 : ParseDouble(value, x2)
                Case 21 : ParseDouble(value, y2)
                Case 31 : ParseDouble(value, z2)
                Case 12 : ParseDouble(value, x3)
                Case 22 : ParseDouble(value, y3)
                Case 32 : ParseDouble(value, z3)
                Case 13 : ParseDouble(value, x4) : hasFour = True
                Case 23 : ParseDouble(value, y4)
                Case 33 : ParseDouble(value, z4)
                Case 6  : ' ignored
                Case 7  : ' ignored
                Case 9  : ' ignored
                Case 14, 15, 16, 17 : ' ignored
                Case 18, 19 : ' ignored
            End Select
        End While
        Dim w3d As New Wire3DEntity()
        w3d.Handle = handleStr
        w3d.Layer = layerName
        w3d.EntityColor = If(colorIdx = 256 OrElse colorIdx = 0, Color.White, AciToColor(colorIdx))
        ' Without code 13 the face is a triangle, closed from corner 3 back to corner 1.
        w3d.AddEdge(x1, y1, z1, x2, y2, z2)
        w3d.AddEdge(x2, y2, z2, x3, y3, z3)
        If hasFour Then
            w3d.AddEdge(x3, y3, z3, x4, y4, z4)
            w3d.AddEdge(x4, y4, z4, x1, y1, z1)
        Else
            w3d.AddEdge(x3, y3, z3, x1, y1, z1)
        End If
        If hasFour Then
            w3d.AddFace({x1, x2, x3, x4}, {y1, y2, y3, y4}, {z1, z2, z3, z4})
        Else
            w3d.AddFace({x1, x2, x3}, {y1, y2, y3}, {z1, z2, z3})
        End If
        Return w3d
    End Function

    ''' <summary>
    ''' A vertex is stored only when 10, 20 and 30 arrive in that order. A vertex missing its 30 is
    ''' never stored, and its X and Y are overwritten by the next 10.
    ''' </summary>
    Private Function ReadMesh() As PolylineEntity
        ' MESH: read the vertex list (after code 92) and the face lists (after code 93)
        ' and emit one closed polyline per face with at least 3 vertices.
        Dim layerName As String = "0", handleStr As String = ""
        Dim colorIdx As Integer = 256, hideFlag As Integer = 0
        Dim pxs As New List(Of Double), pys As New List(Of Double)
        Dim pzs As New List(Of Double)
        Dim curVX As Double? = Nothing, curVY As Double? = Nothing
        Dim edgeIdxs As New List(Of Integer)
        Dim inEdgeLoop As Boolean = False

        While _pos < _lines.Length
            Dim savedPos As Integer = _pos
            Dim code As Integer = 0, value As String = ""
            If Not ReadPair(code, value) Then Exit While
            If code = 0 Then _pos = savedPos : Exit While
            Dim v As Double = 0
            Select Case code
                Case 5  : handleStr = value
                Case 8  : layerName = value
                Case 62 : Integer.TryParse(value.Trim(), colorIdx)
                Case 67 : Integer.TryParse(value.Trim(), hideFlag)
                ' Codes 92 and 93 switch between the two parts. Vertex coordinates are taken only
                ' outside the face list, which runs from code 93 to code 94, and code 90 values
                ' only inside it.
                Case 92, 94 : inEdgeLoop = False
                Case 93 : inEdgeLoop = True
                Case 10
                    If Not inEdgeLoop Then ParseDouble(value, v) : curVX = v
                Case 20
                    If Not inEdgeLoop AndAlso curVX.HasValue Then ParseDouble(value, v) : curVY = v
                Case 30
                    If Not inEdgeLoop AndAlso curVX.HasValue AndAlso curVY.HasValue Then
                        ParseDouble(value, v)
                        pxs.Add(curVX.Value) : pys.Add(curVY.Value) : pzs.Add(v)
                        curVX = Nothing : curVY = Nothing
                    End If
                Case 90
                    If inEdgeLoop Then
                        Dim c As Integer = 0
                        Integer.TryParse(value.Trim(), c)
                        ' All code 90 values inside the face list go into one flat stream, which
                        ' is split into faces after the loop.
                        edgeIdxs.Add(c)
                    End If
            End Select
        End While

        ' Without vertices no face can resolve, so the mesh is dropped.
        If hideFlag = 1 OrElse pxs.Count = 0 Then Return Nothing
        Dim col As Color = If(colorIdx = 256 OrElse colorIdx = 0, Color.White, AciToColor(colorIdx))

        ' Each face list entry is a vertex count followed by that many vertex indices.
        Dim fc As Integer = 0, ei As Integer = 0
        ' Example: the stream 4,0,1,2,3,3,0,2,4 gives a quad on vertices 0 to 3 and a triangle on
        ' vertices 0, 2 and 4. Indices are zero-based here, unlike POLYLINE faces.
        While ei < edgeIdxs.Count
            Dim cnt As Integer = edgeIdxs(ei) : ei += 1
            ' A count below 3 skips that many values, and a negative count skips only itself. A
            ' count larger than what remains moves ei past the end, which ends the loop.
            If cnt < 3 OrElse ei + cnt > edgeIdxs.Count Then ei += Math.Max(0, cnt) : Continue While
            ' Collect the face vertices
            Dim facePts As New List(Of PointF), fvz As New List(Of Double)
            For j As Integer = 0 To cnt - 1
                Dim vi As Integer = edgeIdxs(ei + j)
                ' Out-of-range indices are left out of the face without ending it. A face that
                ' ends up with fewer than three points is dropped.
                If vi >= 0 AndAlso vi < pxs.Count Then
                    facePts.Add(New PointF(CSng(pxs(vi)), CSng(pys(vi)))) : fvz.Add(pzs(vi))
                End If
            Next
            ei += cnt
            If facePts.Count < 3 Then Continue While
            Dim poly3 As New PolylineEntity(facePts, True)
            poly3.Layer = layerName : poly3.EntityColor = col
            ' Face handles are the mesh handle plus _m and a face number.
            poly3.Handle = handleStr & "_m" & fc.ToString() : fc += 1
            ' Supply original Z values
            poly3.VertexZList.AddRange(fvz)
            _pendingEntities.Add(poly3)
        End While

        ' The faces reach the entity list through _pendingEntities.
        Return Nothing
    End Function

    ''' <summary>Decodes ACIS text in which each printable character c
    ''' (33..126) is stored as 159 - c.  Spaces and other characters pass
    ''' through unchanged.</summary>
    Private Shared Function DecodeAcisText(raw As String) As String
        ' The mapping 159 - c sends 33..126 onto itself in reverse order, so applying it twice
        ' gives back the input. Characters outside that range, including non-ASCII ones, are
        ' copied unchanged.
        Dim sb As New System.Text.StringBuilder(raw.Length)
        For Each c In raw
            Dim v As Integer = AscW(c)
            If v = 32 Then
                sb.Append(c)
            ElseIf v >= 33 AndAlso v < 127 Then
                sb.Append(ChrW(159 - v))
            Else
                sb.Append(c)
            End If
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Collects the decoded text lines from codes 1 and 3, then builds one closed outline from the
    ''' coordinates ExtractAcisFacePoints finds. With fewer than three points the surface is
    ''' dropped. Points are used in the order their records appear.
    ''' </summary>
    Private Function ReadAcisSurface() As PolylineEntity
        ' Convert an ACIS surface to a closed PolylineEntity built from the
        ' points found in its SAT text.
        Dim layerName As String = "0", handleStr As String = ""
        Dim colorIdx As Integer = 256, hideFlag As Integer = 0
        Dim acisLines As New List(Of String)()
        While _pos < _lines.Length
            Dim savedPos As Integer = _pos
            Dim code As Integer = 0, value As String = ""
            If Not ReadPair(code, value) Then Exit While
            If code = 0 Then _pos = savedPos : Exit While
            Select Case code
                Case 5  : handleStr = value
                Case 8  : layerName = value
                Case 62 : Integer.TryParse(value.Trim(), colorIdx)
                Case 67 : Integer.TryParse(value.Trim(), hideFlag)
                ' Each code 1 or 3 value is decoded and kept as one line; lines are not joined
                ' here.
                Case 1, 3 : acisLines.Add(DecodeAcisText(value))
            End Select
        End While
        If hideFlag = 1 OrElse acisLines.Count = 0 Then Return Nothing
        Dim col As Color = If(colorIdx = 256 OrElse colorIdx = 0, Color.White, AciToColor(colorIdx))
        Dim verts As New List(Of PointF)()
        Dim zList As New List(Of Double)()
        ExtractAcisFacePoints(acisLines, verts, zList)
        If verts.Count < 3 Then Return Nothing
        Dim poly As New PolylineEntity(verts, True)
        poly.Handle = handleStr
        poly.Layer = layerName
        poly.EntityColor = col
        If zList.Exists(Function(z As Double) z <> 0) Then poly.VertexZList.AddRange(zList)
        Return poly
    End Function

    ''' <summary>Collects the coordinates of the "point" records in ACIS SAT text.
    ''' When fewer than three are found, sampled points of the
    ''' "ellipse-curve" records are added instead.</summary>
    Private Shared Sub ExtractAcisFacePoints(acisLines As List(Of String),
                                             verts As List(Of PointF), zList As List(Of Double))
        ' Sampled ellipse-curve points
        Dim ellipsePts As New List(Of PointF)()
        Dim ellipseZs As New List(Of Double)()
        For Each l In acisLines
            ' Tokens are split on spaces only, and lines with fewer than two tokens are skipped.
            Dim parts = l.Trim().Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            If parts.Length < 2 Then Continue For
            Dim kw = parts(0).ToLowerInvariant()
            If kw = "point" Then
                ' Format: point ... x y z [#]
                ' Skip back past the trailing "#" terminator if present
                Dim endIdx As Integer = parts.Length - 1
                ' Coordinates are the last three numeric tokens, read backwards from the end,
                ' before any trailing #. A non-numeric token stops the scan, so a line whose tail
                ' is not three numbers adds no point.
                If parts(endIdx) = "#" Then endIdx -= 1
                Dim coords As New List(Of Double)
                For i As Integer = endIdx To 1 Step -1
                    Dim d As Double
                    If Double.TryParse(parts(i), NumberStyles.Float,
                                       CultureInfo.InvariantCulture, d) Then
                        coords.Insert(0, d)
                        If coords.Count = 3 Then Exit For
                    Else
                        Exit For
                    End If
                Next
                If coords.Count = 3 Then
                    verts.Add(New PointF(CSng(coords(0)), CSng(coords(1))))
                    zList.Add(coords(2))
                End If
            ElseIf kw = "ellipse-curve" Then
                ' Parameters between the first and second "#":
                ' [0..2] = centre, [6],[7] = major axis X/Y, [9] = radius ratio,
                ' [10],[11] = start/end parameter (optional, default 0..2π)
                Dim hashCount As Integer = 0
                Dim params As New List(Of Double)
                For Each tok In parts
                    If tok = "#" Then
                        hashCount += 1
                        If hashCount = 2 Then Exit For
                    ElseIf hashCount = 1 Then
                        Dim d As Double
                        If Double.TryParse(tok, NumberStyles.Float,
                                           CultureInfo.InvariantCulture, d) Then
                            params.Add(d)
                        End If
                    End If
                Next
                ' At least ten numbers are needed to reach the ratio. Start and end parameters are
                ' used only when twelve are present.
                If params.Count >= 10 Then
                    Dim ctrX As Double = params(0)
                    Dim ctrY As Double = params(1)
                    Dim ctrZ As Double = params(2)
                    Dim mjX As Double = params(6)
                    Dim mjY As Double = params(7)
                    Dim ratio2 As Double = params(9)
                    ' Only the X and Y of the major axis are used, so the outline is sampled in
                    ' the horizontal plane at the center's Z.
                    Dim majorMag As Double = Math.Sqrt(mjX * mjX + mjY * mjY)
                    If majorMag < 0.0000000001 Then Continue For
                    Dim rotAngle As Double = Math.Atan2(mjY, mjX)
                    Dim startParam As Double = 0
                    Dim endParam As Double = 2 * Math.PI
                    If params.Count >= 12 Then
                        startParam = params(10)
                        endParam = params(11)
                    End If
                    Dim sweep As Double = endParam - startParam
                    ' A sweep near zero is taken as a full ellipse, and a negative sweep wraps by
                    ' a full turn.
                    If Math.Abs(sweep) < 0.001 Then sweep = 2 * Math.PI
                    If sweep < 0 Then sweep += 2 * Math.PI
                    ' 32 samples per full turn, at least 8. The end point is not repeated, which
                    ' suits the closed polyline built by the caller.
                    Dim n As Integer = Math.Max(8, CInt(32.0 * Math.Abs(sweep) / (2 * Math.PI)))
                    For i As Integer = 0 To n - 1
                        Dim tp As Double = startParam + sweep * i / n
                        Dim ep = majorMag * Math.Cos(tp)
                        ' The point is taken on the unrotated ellipse, then rotated by the
                        ' major-axis angle. With major (10,0) and ratio 0.5, parameter 90 degrees
                        ' gives (0,5) before rotation.
                        Dim ep2 = majorMag * ratio2 * Math.Sin(tp)
                        Dim cosA = Math.Cos(rotAngle)
                        Dim sinA = Math.Sin(rotAngle)
                        ellipsePts.Add(New PointF(CSng(ctrX + (ep * cosA - ep2 * sinA)),
                                          CSng(ctrY + (ep * sinA + ep2 * cosA))))
                        ellipseZs.Add(ctrZ)
                    Next
                End If
            End If
        Next
        ' Ellipse samples are appended only when point records gave fewer than three points. Any
        ' one or two points already found stay at the front.
        If verts.Count < 3 Then
            verts.AddRange(ellipsePts)
            zList.AddRange(ellipseZs)
        End If
    End Sub

    ''' <summary>
    ''' Decodes the SAT text, splits it into #-terminated records numbered from 0, and treats each
    ''' record's position as the target of $n references. It first collects point, vertex and edge
    ''' records and emits every resolvable edge as a wire line. Then it walks body, lump, shell,
    ''' face, loop and coedge chains to add one polygon per face from its first loop.
    ''' </summary>
    Private Function ReadAcisSolid() As EntityBase
        ' Parse ACIS solid/body/region records into wire edges and faces.
        Dim layerName As String = "0", handleStr As String = ""
        Dim colorIdx As Integer = 256, hideFlag As Integer = 0
        Dim acisLines As New List(Of String)()
        While _pos < _lines.Length
            Dim savedPos As Integer = _pos
            Dim code As Integer = 0, value As String = ""
            If Not ReadPair(code, value) Then Exit While
            If code = 0 Then _pos = savedPos : Exit While
            Select Case code
                Case 5  : handleStr = value
                Case 8  : layerName = value
                Case 62 : Integer.TryParse(value.Trim(), colorIdx)
                Case 67 : Integer.TryParse(value.Trim(), hideFlag)
                Case 1, 3 : acisLines.Add(DecodeAcisText(value))
            End Select
        End While
        If hideFlag = 1 OrElse acisLines.Count = 0 Then Return Nothing
        Dim col As Color = If(colorIdx = 256 OrElse colorIdx = 0, Color.White, AciToColor(colorIdx))
        ' The model records start at the first "asmheader" or "body" keyword.
        Dim acisText As String = " " & String.Join(" ", acisLines)
        Dim modelStart As Integer = -1
        For Each idTag In {" asmheader ", " body "}
            Dim p2 As Integer = acisText.IndexOf(idTag)
            If p2 >= 0 Then
                If modelStart < 0 OrElse p2 < modelStart Then
                    modelStart = p2
                End If
            End If
        Next
        If modelStart < 0 Then Return Nothing
        ' Substring skips the matched leading space, so the first record starts with its keyword.
        Dim modelPart As String = acisText.Substring(modelStart + 1)
        ' Records are separated by '#'
        Dim recs() As String = modelPart.Split("#"c)
        ' point, vertex and edge records
        Dim ptIdxToCoords As New Dictionary(Of Integer, (Double, Double, Double))()
        Dim vtx2pointIdx As New Dictionary(Of Integer, Integer)()
        Dim edgeVts As New List(Of (Integer, Integer))()
        Dim edgeIdxToPair As New Dictionary(Of Integer, (Integer, Integer))()
        For ri As Integer = 0 To recs.Length - 1
            Dim parts() As String = recs(ri).Trim().Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            If parts.Length = 0 Then Continue For
            Dim kw As String = parts(0)
            ' Keywords are compared case-sensitively here, while the face walk below compares them
            ' case-insensitively.
            If kw = "point" Then
                Dim tok = New List(Of Double)()
                For i As Integer = parts.Length - 1 To 1 Step -1
                    Dim d As Double
                    If Double.TryParse(parts(i), NumberStyles.Float,
                                       CultureInfo.InvariantCulture, d) Then
                        tok.Insert(0, d)
                        If tok.Count = 3 Then Exit For
                    Else
                        Exit For
                    End If
                Next
                If tok.Count = 3 Then
                    ptIdxToCoords(ri) = (tok(0), tok(1), tok(2))
                End If
            ElseIf kw = "vertex" Then
                For i As Integer = parts.Length - 1 To 1 Step -1
                    ' The last $ reference in a vertex record is taken as its point record.
                    If parts(i).StartsWith("$") Then
                        Dim pIdx As Integer
                        If Integer.TryParse(parts(i).Substring(1), pIdx) Then
                            vtx2pointIdx(ri) = pIdx
                        End If
                        Exit For
                    End If
                Next
            ElseIf kw = "edge" Then
                Dim vtxIdxs = New List(Of Integer)()
                For i As Integer = 1 To parts.Length - 1
                    ' The first two non-null $ references of an edge are taken as its start and
                    ' end vertex records.
                    If parts(i).StartsWith("$") AndAlso Not parts(i) = "$-1" Then
                        Dim vIdx As Integer
                        If Integer.TryParse(parts(i).Substring(1), vIdx) AndAlso vIdx >= 0 Then
                            vtxIdxs.Add(vIdx)
                            If vtxIdxs.Count = 2 Then Exit For
                        End If
                    End If
                Next
                If vtxIdxs.Count = 2 Then
                    edgeVts.Add((vtxIdxs(0), vtxIdxs(1)))
                    edgeIdxToPair(ri) = (vtxIdxs(0), vtxIdxs(1))
                End If
            End If
        Next
        Dim w3d As New Wire3DEntity()
        For Each ev In edgeVts
            Dim pIdx1 As Integer, pIdx2 As Integer
            ' An edge is drawn only when both vertex records and both point records resolve; other
            ' edges are skipped.
            If vtx2pointIdx.TryGetValue(ev.Item1, pIdx1) AndAlso vtx2pointIdx.TryGetValue(ev.Item2, pIdx2) Then
                Dim coord1 As (Double, Double, Double) = Nothing
                Dim coord2 As (Double, Double, Double) = Nothing
                If ptIdxToCoords.TryGetValue(pIdx1, coord1) AndAlso ptIdxToCoords.TryGetValue(pIdx2, coord2) Then
                    w3d.AddEdge(coord1.Item1, coord1.Item2, coord1.Item3,
                                coord2.Item1, coord2.Item2, coord2.Item3)
                End If
            End If
        Next
        ' Keyword, tokens and referenced record indices of every record.
        Dim faceLoopRecs(recs.Length - 1) As List(Of Integer)
        Dim faceLoopParts(recs.Length - 1)() As String
        Dim faceLoopKeywords(recs.Length - 1) As String
        ' Precomputes each record's tokens, keyword and all in-range $ references, so the lookups
        ' below are plain list scans.
        For ri As Integer = 0 To recs.Length - 1
            Dim parts() As String = recs(ri).Trim().Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            faceLoopParts(ri) = parts
            faceLoopKeywords(ri) = If(parts.Length > 0, parts(0), "")
            Dim edgeRi = New List(Of Integer)()
            For i As Integer = 1 To parts.Length - 1
                If parts(i).StartsWith("$") AndAlso Not parts(i) = "$-1" Then
                    Dim eRI As Integer
                    ' References outside the record array are dropped, which also keeps the
                    ' functions below from indexing out of range.
                    If Integer.TryParse(parts(i).Substring(1), eRI) AndAlso eRI >= 0 AndAlso eRI < recs.Length Then
                        edgeRi.Add(eRI)
                    End If
                End If
            Next
            faceLoopRecs(ri) = edgeRi
        Next
        ' Records of a given keyword referenced by a record.
        Dim ri2list As Func(Of Integer, String, List(Of Integer)) =
            Function(idx As Integer, t As String) As List(Of Integer)
                ' Returns, in token order, the referenced records that have the requested keyword.
                Dim r = New List(Of Integer)()
                If idx >= 0 AndAlso idx < recs.Length Then
                    For Each j In faceLoopRecs(idx)
                        If String.Equals(faceLoopKeywords(j), t,
                                         StringComparison.OrdinalIgnoreCase) Then
                            r.Add(j)
                        End If
                    Next
                End If
                Return r
            End Function
        Dim firstOrNone As Func(Of List(Of Integer), Integer) =
            Function(lst As List(Of Integer)) If(lst.Count > 0, lst(0), -1)
        ' Follows a chain of records of one keyword until it repeats or ends.
        Dim followNext As Func(Of Integer, String, List(Of Integer)) =
            Function(chainStart As Integer, chainType As String) As List(Of Integer)
                ' The seen set stops the walk on cycles, so records that point at each other each
                ' appear once.
                Dim chain = New List(Of Integer)()
                Dim seen = New HashSet(Of Integer)()
                Dim c = chainStart
                ' seen.Add returns False for a record already visited, which ends the loop; -1
                ' ends it when no unvisited successor exists.
                While c >= 0 AndAlso seen.Add(c)
                    chain.Add(c)
                    Dim nextIdx = -1
                    ' The first unvisited reference with the same keyword becomes the next
                    ' element. For example, a face record that references another face continues
                    ' the chain there.
                    For Each idx In ri2list(c, chainType)
                        If Not seen.Contains(idx) Then
                            nextIdx = idx
                            Exit For
                        End If
                    Next
                    c = nextIdx
                End While
                Return chain
            End Function
        ' True unless the record is marked "reversed".
        Dim isForward As Func(Of Integer, Boolean) =
            Function(recIdx As Integer) As Boolean
                ' Any token equal to reversed, anywhere in the record, marks it as reversed.
                Dim ps = faceLoopParts(recIdx)
                For Each p In ps
                    If p = "reversed" Then
                        Return False
                    End If
                Next
                Return True
            End Function
        Dim isBody As Func(Of Integer, Boolean) =
            Function(x As Integer) As Boolean
                Return String.Equals(faceLoopKeywords(x), "body",
                                     StringComparison.OrdinalIgnoreCase)
            End Function
        For ri As Integer = 0 To recs.Length - 1
            If Not isBody(ri) Then Continue For
            ' Each body's first lump starts a chain of lumps. The same pattern repeats for shells
            ' within a lump and faces within a shell.
            Dim lumps As List(Of Integer) = followNext(
                firstOrNone(ri2list(ri, "lump")), "lump")
            For Each lump In lumps
                Dim shells As List(Of Integer) = followNext(
                    firstOrNone(ri2list(lump, "shell")), "shell")
                For Each shellIdx In shells
                    Dim faces As List(Of Integer) = followNext(
                        firstOrNone(ri2list(shellIdx, "face")), "face")
                    For Each face In faces
                        Dim loopsList As List(Of Integer) = followNext(
                            firstOrNone(ri2list(face, "loop")), "loop")
                        If loopsList.Count = 0 Then Continue For
                        ' Only the outer (first) loop is used.
                        Dim outerLoop As Integer = loopsList.Item(0)
                        ' The walk starts at the first coedge referenced by the loop.
                        Dim firstCe As Integer = firstOrNone(ri2list(outerLoop, "coedge"))
                        If firstCe < 0 Then Continue For
                        Dim ces = New List(Of Integer)()
                        Dim ce = firstCe, prevCe = -1
                        Dim steps = 0
                        While True
                            ces.Add(ce)
                            ' Candidates for the next coedge are the coedges referenced by the
                            ' current one that also reference the outer loop. The coedge just left
                            ' is avoided when another candidate exists.
                            Dim nxs = ri2list(ce, "coedge").Where(
                                Function(x) ri2list(x, "loop").Contains(outerLoop)).Distinct().ToList()
                            Dim notBack = nxs.Where(Function(x) x <> prevCe).ToList()
                            Dim nx = If(notBack.Count > 0, notBack(0),
                                If(nxs.Count > 0, nxs(0), -1))
                            steps += 1
                            ' The walk stops at a dead end, on returning to the first coedge, or
                            ' after 500 steps as a cap on a loop that never closes.
                            If nx < 0 OrElse steps > 500 OrElse
                                nx = firstCe Then Exit While
                            prevCe = ce
                            ce = nx
                        End While
                        ' Fewer than three coedges cannot form a polygon.
                        If ces.Count < 3 Then Continue For
                        ' Build the polygon from the start vertex of each coedge's edge
                        ' (end vertex for reversed coedges).
                        Dim polyVxs = New List(Of Double)()
                        Dim polyVys = New List(Of Double)()
                        Dim polyVzs = New List(Of Double)()
                        Dim ok = True
                        For Each cec In ces
                            Dim erIdx = firstOrNone(ri2list(cec, "edge"))
                            Dim pair As (Integer, Integer) = Nothing
                            If erIdx < 0 OrElse Not edgeIdxToPair.TryGetValue(erIdx, pair) Then
                                ' A single unresolved coedge discards the whole face instead of
                                ' leaving a gap.
                                ok = False : Exit For
                            End If
                            ' Forward coedges contribute their edge's first vertex and reversed
                            ' ones the second, so consecutive corners follow the loop's direction.
                            Dim wv = If(isForward(cec), pair.Item1, pair.Item2)
                            Dim ci As Integer
                            Dim cd As (Double, Double, Double) = Nothing
                            If Not vtx2pointIdx.TryGetValue(wv, ci) OrElse Not ptIdxToCoords.TryGetValue(ci, cd) Then
                                ok = False : Exit For
                            End If
                            polyVxs.Add(cd.Item1)
                            polyVys.Add(cd.Item2)
                            polyVzs.Add(cd.Item3)
                        Next
                        If Not ok OrElse polyVxs.Count < 3 Then Continue For
                        w3d.AddFace(polyVxs.ToArray(),
                                    polyVys.ToArray(),
                                    polyVzs.ToArray())
                    Next
                Next
            Next
        Next
        ' A solid that gave neither edges nor faces is dropped. Layer, handle and color are set
        ' only on a kept result.
        If w3d.Edges.Count = 0 AndAlso w3d.Faces.Count = 0 Then Return Nothing
        w3d.Layer = layerName
        w3d.Handle = handleStr
        w3d.EntityColor = col
        Return w3d
    End Function

    ' Builds a closed 32-segment polyline approximating a circle.
    Private Shared Function BuildDiscPolyline(handle As String, layer As String, col As System.Drawing.Color, cx As Double, cy As Double, cz As Double, r As Double) As PolylineEntity
        ' Places 32 evenly spaced points starting at angle 0 and does not repeat the first; the
        ' closed flag supplies the last segment. Radius 5 around (0,0) starts at (5,0), with a
        ' point every 11.25 degrees.
        Dim circPts = New List(Of PointF)(32)
        Dim circZs As New List(Of Double)(32)
        For i As Integer = 0 To 31
            Dim a = Math.PI * 2 * i / 32
            circPts.Add(New PointF(CSng(cx + r * Math.Cos(a)), CSng(cy + r * Math.Sin(a))))
            circZs.Add(cz)
        Next
        Dim poly As New PolylineEntity(circPts, True)
        poly.VertexZList.AddRange(circZs)
        poly.Handle = handle : poly.Layer = layer : poly.EntityColor = col
        ' Center and radius are stored on the polyline alongside its points.
        poly.CircleCenter = New PointF(CSng(cx), CSng(cy))
        poly.CircleRadius = r
        Return poly
    End Function

    ''' <summary>
    ''' Reads an INSERT: block name, insertion point with elevation, X and Y scales (default 1),
    ''' rotation in degrees and normal. Up to five MINICAD XDATA strings are kept in Attributes.
    ''' Code 43 and the column and row codes are not read.
    ''' </summary>
    Private Function ReadInsert() As BlockReference
        Dim blkName As String = "", layerName As String = "0", handleStr As String = ""
        Dim x As Double = 0, y As Double = 0, z As Double = 0
        Dim sx As Double = 1, sy As Double = 1, sr As Double = 0
        Dim colorIdx As Integer = 256, hideFlag As Integer = 0

        ' ── MINICAD XDATA capture ──────────────────────────────────
        Dim attrs() As String = {"", "", "", "", ""}   ' MINICAD 1000 values (max 5)
        Dim hasMiniCADData As Boolean = False
        Dim inMiniCADGroup As Boolean = False
        Dim xdataValueIdx As Integer = 0
        Dim nx As Double = 0, ny As Double = 0, nz As Double = 1
        Dim mirrorZ As Boolean = False
        While _pos < _lines.Length
            Dim savedPos As Integer = _pos
            Dim code As Integer = 0, value As String = ""
            If Not ReadPair(code, value) Then Return Nothing
            If code = 0 Then _pos = savedPos : Exit While
            Select Case code
                Case 5  : handleStr = value
                Case 2  : blkName = value
                Case 8  : layerName = value
                Case 62 : Integer.TryParse(value.Trim(), colorIdx)
                Case 67 : Integer.TryParse(value.Trim(), hideFlag)
                Case 10 : ParseDouble(value, x)
                Case 20 : ParseDouble(value, y)
                Case 30 : ParseDouble(value, z) ' elevation
                Case 41 : ParseDouble(value, sx) ' X scale
                Case 42 : ParseDouble(value, sy) ' Y scale
                Case 50 : ParseDouble(value, sr) ' rotation in degrees
                Case 210 : ParseDouble(value, nx)
                Case 220 : ParseDouble(value, ny)
                Case 230 : ParseDouble(value, nz)
                ' Any code 1001 sets hasMiniCADData, whichever application name follows, and
                ' restarts the value index. Values are stored only while the current group is
                ' MINICAD.
                Case 1001 : inMiniCADGroup = value.Trim().Equals("MINICAD", StringComparison.OrdinalIgnoreCase) : xdataValueIdx = 0 : hasMiniCADData = True
                ' Single-line If: both the store and the increment happen only for MINICAD values
                ' within the five slots.
                Case 1000 : If inMiniCADGroup AndAlso xdataValueIdx < 5 Then attrs(xdataValueIdx) = value : xdataValueIdx += 1
            End Select
        End While
        If hideFlag = 1 Then Return Nothing

        ' Transform OCS coordinates to WCS.
        If IsNonDefaultExtrusion(nx, ny, nz) Then
            Dim wcsX, wcsY, wcsZ As Double
            ' The insertion point is an OCS value; after this line x, y and z are world
            ' coordinates.
            OcsToWcs(x, y, z, nx, ny, nz, wcsX, wcsY, wcsZ)
            x = wcsX : y = wcsY : z = wcsZ

            ' ── When the OCS axes lie in the XY plane, fold their in-plane
            ' rotation into the insert: rotation angle, Y scale sign and mirroring.
            Dim nx2, ny2, nz2 As Double
            Dim ax_x2, ax_y2, ax_z2 As Double : Dim ay_x2, ay_y2, ay_z2 As Double
            OcsAxes(nx, ny, nz, nx2, ny2, nz2, ax_x2, ax_y2, ax_z2, ay_x2, ay_y2, ay_z2)
            ' Example: N = (0,0,-1) gives Ax = (-1,0,0) and Ay = (0,1,0). The x-axis angle is then
            ' 180 degrees and yFactor is 1 / -1 = -1, so the Y scale flips sign, the rotation
            ' grows by 180 and MirrorZ is set.
            If Math.Abs(ax_z2) < 0.000001 AndAlso Math.Abs(ay_z2) < 0.000001 Then
                Dim xAxisAngle = Math.Atan2(ax_y2, ax_x2)
                Dim cosA = Math.Cos(xAxisAngle)
                Dim sinA = Math.Sin(xAxisAngle)
                Dim yFactor As Double
                ' Divides by whichever of cos and sin is larger in magnitude, so it never divides
                ' by a value near zero. The result is +1 when Ay lies 90 degrees counter-clockwise
                ' from Ax, and -1 when it lies clockwise.
                If Math.Abs(cosA) >= Math.Abs(sinA) Then
                    yFactor = ay_y2 / cosA
                Else
                    yFactor = -ay_x2 / sinA
                End If
                sy *= yFactor
                sr += xAxisAngle * 180.0 / Math.PI
                ' A negative normal Z marks the insert as mirrored.
                mirrorZ = nz2 < 0
            End If
        End If
        Dim blk As New BlockReference(blkName, New PointF(CSng(x), CSng(y)))
        ' InsertionZ keeps the world elevation, because the insertion point itself is a 2D PointF.
        blk.Handle = handleStr : blk.Layer = layerName : blk.InsertionZ = z : blk.ScaleX = sx : blk.ScaleY = sy
        blk.RotationDeg = sr
        blk.MirrorZ = mirrorZ
        blk.EntityColor = If(colorIdx = 256 OrElse colorIdx = 0, Color.White, AciToColor(colorIdx))
        ' Keep the MINICAD XDATA values on the block reference for round-trip.
        If hasMiniCADData Then blk.Attributes = attrs
        Return blk
    End Function

    ''' <summary>
    ''' Door parameters come from plain group codes, with the defaults below when codes are missing:
    ''' wall 300, height 2100, width 900 and hinge True. A color index of 0 or 256 gives Yellow.
    ''' </summary>
    Private Function ReadDoor(doorKind As DoorType) As DoorEntity
        ' code 10/20: insertion point, 11/21: wall direction,
        ' code 40: WallWidth, 41: door height, 42: door width, code 70: hinge flag
        Dim layerName = "0", handleStr = ""
        Dim colorIdx = 256
        ' nx and ny are the wall direction from codes 11/21, defaulting to the +X axis; they are
        ' not an extrusion normal.
        Dim x = 0.0, y = 0.0, nx = 1.0, ny = 0.0
        Dim wallWidth = 300.0, doorHeight = 2100.0, doorWidth = 900.0
        ' Hinge stays True when code 70 is absent, but any code 70 value other than 1 sets it to
        ' False.
        Dim hinge = True
        While _pos < _lines.Length
            Dim savedPos = _pos
            Dim code As Integer = 0, value As String = ""
            If Not ReadPair(code, value) Then Return Nothing
            If code = 0 Then _pos = savedPos : Exit While
            Select Case code
                Case 5  : handleStr = value
                Case 8  : layerName = value
                Case 62 : Integer.TryParse(value.Trim(), colorIdx)
                Case 10 : ParseDouble(value, x)
                Case 20 : ParseDouble(value, y)
                Case 11 : ParseDouble(value, nx)
                Case 21 : ParseDouble(value, ny)
                Case 40 : ParseDouble(value, wallWidth)
                Case 41 : ParseDouble(value, doorHeight)
                Case 42 : ParseDouble(value, doorWidth)
                Case 70
                    Dim h As Integer = 0 : Integer.TryParse(value.Trim(), h) : hinge = (h = 1)
            End Select
        End While
        ' The door kind comes from the entity type name in ReadEntity: PORTA1 is single leaf and
        ' PORTA2 double leaf.
        Dim door As New DoorEntity(New PointF(CSng(x), CSng(y)), CSng(nx),
                                   CSng(ny), wallWidth, doorHeight,
                                   doorWidth, doorKind, hinge)
        door.Handle = handleStr : door.Layer = layerName
        door.EntityColor = If(colorIdx = 256 OrElse colorIdx = 0, Color.Yellow, AciToColor(colorIdx))
        Return door
    End Function

    ''' <summary>
    ''' Same pattern as ReadDoor, with a window's four sizes defaulting to wall 300, sill 900,
    ''' height 1200 and width 1000. A color index of 0 or 256 gives SkyBlue.
    ''' </summary>
    Private Function ReadWindow() As WindowEntity
        ' code 10/20: insertion point, 11/21: wall direction, 40: WallWidth,
        ' code 41: sill height, code 42: window height, code 43: window width
        Dim layerName = "0", handleStr = ""
        Dim colorIdx = 256
        Dim x = 0.0, y = 0.0, nx = 1.0, ny = 0.0
        Dim wallWidth = 300.0, sillHeight = 900.0, windowHeight = 1200.0, windowWidth = 1000.0
        While _pos < _lines.Length
            Dim savedPos = _pos
            Dim code As Integer = 0, value As String = ""
            If Not ReadPair(code, value) Then Return Nothing
            If code = 0 Then _pos = savedPos : Exit While
            Select Case code
                Case 5  : handleStr = value
                Case 8  : layerName = value
                Case 62 : Integer.TryParse(value.Trim(), colorIdx)
                Case 10 : ParseDouble(value, x)
                Case 20 : ParseDouble(value, y)
                Case 11 : ParseDouble(value, nx)
                Case 21 : ParseDouble(value, ny)
                Case 40 : ParseDouble(value, wallWidth)
                Case 41 : ParseDouble(value, sillHeight)
                Case 42 : ParseDouble(value, windowHeight)
                Case 43 : ParseDouble(value, windowWidth)
            End Select
        End While
        Dim win As New WindowEntity(New PointF(CSng(x), CSng(y)), CSng(nx),
                                    CSng(ny), wallWidth, sillHeight,
                                    windowHeight, windowWidth)
        win.Handle = handleStr : win.Layer = layerName
        win.EntityColor = If(colorIdx = 256 OrElse colorIdx = 0, Color.SkyBlue, AciToColor(colorIdx))
        Return win
    End Function

    ''' <summary>
    ''' Centerline points pair codes 10 and 20 like LWPOLYLINE vertices. Only the exact value 1 in
    ''' code 70 closes the wall, and fewer than two points drops it.
    ''' </summary>
    Private Function ReadWall() As WallEntity
        ' Centerline points: code 10/20 pairs;
        ' code 40: WallWidth, code 41: ZHeight, code 70: IsClosed
        Dim layerName = "0", handleStr = ""
        Dim colorIdx = 256
        Dim wallWidth = 300.0, zHeight = 2700.0, isClosed = False
        Dim pts As New List(Of PointF)
        Dim curX As Double? = Nothing
        While _pos < _lines.Length
            Dim savedPos = _pos
            Dim code As Integer = 0, value As String = ""
            If Not ReadPair(code, value) Then Return Nothing
            If code = 0 Then _pos = savedPos : Exit While
            Dim v As Double = 0
            Select Case code
                Case 5  : handleStr = value
                Case 8  : layerName = value
                Case 62 : Integer.TryParse(value.Trim(), colorIdx)
                Case 40 : ParseDouble(value, wallWidth)
                Case 41 : ParseDouble(value, zHeight)
                Case 70
                    Dim f As Integer = 0 : Integer.TryParse(value.Trim(), f) : isClosed = (f = 1)
                Case 10
                    ' A second X before a Y stores the previous point with Y = 0.
                    If curX.HasValue Then
                        pts.Add(New PointF(CSng(curX.Value), 0.0F))
                    End If
                    ParseDouble(value, v)
                    curX = v
                Case 20
                    ParseDouble(value, v)
                    If curX.HasValue Then
                        pts.Add(New PointF(CSng(curX.Value), CSng(v)))
                        curX = Nothing
                    End If
            End Select
        End While
        ' Flush the last vertex if code 20 never arrived.
        If curX.HasValue Then
            pts.Add(New PointF(CSng(curX.Value), 0.0F))
        End If
        If pts.Count < 2 Then Return Nothing
        Dim wall As New WallEntity(pts, wallWidth, zHeight, isClosed)
        wall.Handle = handleStr : wall.Layer = layerName
        wall.EntityColor = If(colorIdx = 256 OrElse colorIdx = 0, Color.White, AciToColor(colorIdx))
        Return wall
    End Function

    ''' <summary>
    ''' Reads one group: the code line, trimmed, and the value line, untrimmed. It advances _pos by
    ''' two even when the code is not an integer. It returns False without moving when fewer than
    ''' two lines remain; readers that then return Nothing drop the entity in progress.
    ''' </summary>
    Private Function ReadPair(ByRef code As Integer, ByRef value As String) As Boolean
        If _pos + 1 >= _lines.Length Then Return False
        Dim codeStr As String = _lines(_pos).Trim()
        value = _lines(_pos + 1)
        _pos += 2
        Return Integer.TryParse(codeStr, code)
    End Function

    ''' <summary>
    ''' Parses with invariant culture, so a decimal point is read the same under any system locale.
    ''' Double.TryParse writes 0 to its target on failure, so an unreadable value replaces the
    ''' caller's default with 0: a circle with 40 = abc gets radius 0, not 1.
    ''' </summary>
    Private Shared Sub ParseDouble(value As String, ByRef result As Double)
        Double.TryParse(value.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, result)
    End Sub

    ''' <summary>
    ''' Strips MTEXT inline formatting and keeps the plain text. Example: {\fSans|b0;Hello}\PWorld
    ''' becomes Hello, a line feed, then World: \f and its argument up to the ; are removed, the
    ''' braces are removed, and \P becomes a line feed.
    ''' </summary>
    Private Shared Function CleanMText(s As String) As String
        Dim sb As New System.Text.StringBuilder()
        Dim i As Integer = 0

        ' A backslash at the very end has no code character after it and is copied as text.
        While i < s.Length
            ' ── Formatting / control codes (\P, \~, \A, \C, …) ─────────────
            If s(i) = "\"c AndAlso i + 1 < s.Length Then
                ' Codes match case-insensitively, so \p and \P both give a line break.
                Dim nxt As Char = Char.ToUpperInvariant(s(i + 1))
                Select Case nxt
                    Case "P"c
                        sb.Append(vbLf) : i += 2 : Continue While
                    Case "~"c
                        sb.Append(" "c) : i += 2 : Continue While
                    Case "A"c, "C"c, "F"c, "H"c, "Q"c,
                        "S"c, "T"c, "W"c
                        ' Codes that take an argument skip up to and including the next ;. They
                        ' also stop before the next \ or { without consuming it.
                        Dim j = i + 2
                        While j < s.Length AndAlso s(j) <> ";"c AndAlso
                              s(j) <> "\"c AndAlso s(j) <> "{"c
                            j += 1
                        End While
                        If j < s.Length AndAlso s(j) = ";"c Then j += 1
                        i = j : Continue While
                    Case Else
                        ' Any other escape drops the backslash together with the character after
                        ' it.
                        i += 2 : Continue While
                End Select
            End If

            ' Group braces — the bare text is inside
            If s(i) = "{"c OrElse s(i) = "}"c Then
                ' Braces only group formatting; dropping them keeps the text inside.
                i += 1
            Else
                sb.Append(s(i)) : i += 1
            End If
        End While

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Maps color index values to fixed colors: 1 to 9, the multiples of ten from 10 to 90 except
    ''' 20, and the grays 250 to 255. Every other index, including 0, 256 and negative values, gives
    ''' White. Callers that treat 0 and 256 specially test them before calling.
    ''' </summary>
    Public Shared Function AciToColor(aci As Integer) As Color
        Select Case aci
            Case 1 : Return Color.Red
            Case 2 : Return Color.Yellow
            Case 3 : Return Color.Lime
            Case 4 : Return Color.Cyan
            Case 5 : Return Color.Blue
            Case 6 : Return Color.Magenta
            Case 7 : Return Color.White
            Case 8 : Return Color.DarkGray
            Case 9 : Return Color.Gray
            ' Index 10 gives pure red with the same RGB as index 1, built from components rather
            ' than taken as a named color.
            Case 10 : Return Color.FromArgb(255, 0, 0)
            Case 30 : Return Color.Orange
            Case 40 : Return Color.GreenYellow
            Case 50 : Return Color.OliveDrab
            Case 60 : Return Color.Teal
            Case 70 : Return Color.Navy
            Case 80 : Return Color.Purple
            Case 90 : Return Color.DeepPink
            ' Indices 250 to 255 form a gray ramp from dark to light.
            Case 250 : Return Color.FromArgb(50, 50, 50)
            Case 251 : Return Color.FromArgb(80, 80, 80)
            Case 252 : Return Color.FromArgb(120, 120, 120)
            Case 253 : Return Color.FromArgb(160, 160, 160)
            Case 254 : Return Color.FromArgb(200, 200, 200)
            Case 255 : Return Color.FromArgb(230, 230, 230)
            Case Else : Return Color.White
        End Select
    End Function

End Class
End Namespace
