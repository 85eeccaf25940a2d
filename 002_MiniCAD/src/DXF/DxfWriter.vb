' Serializes a DrawingDocument as ASCII DXF group-code pairs. The sections go out in the order
' HEADER, CLASSES, TABLES, BLOCKS, ENTITIES, OBJECTS and EOF, all through one StreamWriter held in
' _writer. Every handle comes from a single counter that starts above the highest hex handle
' already stored in the document. Block-record and plot-style handles are reserved before any
' output, so the tables, blocks and objects written later can point at them. _currentOwner carries
' the owning block record from the block and entity loops into every writer, including the helpers
' that explode dimensions, walls, doors, windows and 3D solids into lines and polylines.
' Architectural entities keep their parameters in MINICAD XDATA on one carrier entity and tag the
' remaining outline geometry with SKIP.
Imports System.IO
Imports System.Text
Imports System.Globalization
Imports MiniCAD.Drawing
Imports MiniCAD.Entities

Namespace MiniCAD.DXF

    ''' <summary>
    ''' Esporta un DrawingDocument in DXF ASCII AC1032.
    '''
    '''   - Handle delle entità preservati se non vuoti
    '''   - Nuovi handle sequenziali a partire dal massimo handle già presente
    '''   - Block record referenziati tramite il loro handle dalla BLOCK_RECORD table
    '''   - Handle unico per ogni ENDBLK
    ''' </summary>
    Public Class DxfWriter

        ''' <summary>
        ''' Assigned only inside WriteFile's Using block. Every Write* helper writes through it, so
        ''' calling them outside WriteFile finds it Nothing or already disposed.
        ''' </summary>
        Private _writer As StreamWriter
        ''' <summary>
        ''' Generatore di handle sequenziali DXF.
        ''' Parte da 256; il pre-scan che calcola l'handle massimo già presente
        ''' è in <see cref="FindMaxExistingHandle(DrawingDocument)"/>.
        ''' </summary>
        Private _nextHandle As Integer = 256

        ''' <summary>
        ''' Mappatura BlockName -> handle esadecimale del record corrispondente nella BLOCK_RECORD table.
        ''' Gli handle sono pre-assegnati ai block record PRIMA di scrivere qualsiasi
        ''' altra cosa, in modo che BLOCK, ENDBLK ed entità possano referenziarli correttamente.
        ''' </summary>
        Private _blockRecordHandles As Dictionary(Of String, String) =
            New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Handle della block record table stessa (referenziata dai record)</summary>
        Private _blockRecordTableHandle As String = "0"

        ''' <summary>Owner corrente per assegnare correttamente il tag 330 alle entità</summary>
        Private _currentOwner As String = "0"

        ''' <summary>Handle della PLOTSTYLENAME dictionary negli OBJECTS.</summary>
        Private _plotStyleDictHandle As String = "0"

        ''' <summary>Handle del placeholder per il PlotStyle "Normal".
        ''' Inizializzato a 0 e valorizzato da WriteFile prima di scrivere le TABLES.</summary>
        Private _plotStylePlaceholderHandle As String = "0"

        ''' <summary>
        ''' Scrive il documento in formato DXF.
        ''' </summary>
        Public Sub WriteFile(filePath As String, doc As DrawingDocument)
            ' Pre-scan - trova il max handle numerico delle entità preservate, poi parti da +1
            Me._nextHandle = Math.Max(256, FindMaxExistingHandle(doc) + 1)
            ' Example for the start value: a largest stored handle of "1A3" (419) makes numbering
            ' start at 420, written "1A4"; a largest handle of "20" (32) loses to the floor of
            ' 256, so the first new handle is "100". Clearing the map matters when one instance
            ' writes several files, because otherwise names from an earlier document would keep
            ' stale handles.
            Me._blockRecordHandles.Clear()

            ' Pre-registra handle per TUTTI i block record (inclusi *Model_Space e *Paper_Space)
            ' PRIMA di scrivere qualsiasi cosa.
            PreRegisterBlockRecords(doc)

            ' Handle del PLOTSTYLENAME dictionary + placeholder negli OBJECTS.
            ' Tali handle sono referenziati:
            ' - dai layer in TABLES (tag 390, vedi WriteTables)
            ' - dai DICTIONARY in OBJECTS
            ' Vanno pre-assegnati PRIMA delle tabelle.
            Me._plotStyleDictHandle = Me.NextHandle()
            ' For a document with no stored handles and one user block, handles so far are
            ' *Model_Space 100, *Paper_Space 101, the block 102, the plot style dictionary 103 and
            ' the placeholder 104. The tables then continue from 105.
            Me._plotStylePlaceholderHandle = Me.NextHandle()

            ' The section order below follows the DXF layout: HEADER, CLASSES, TABLES, BLOCKS,
            ' ENTITIES, OBJECTS, EOF. Handles are also consumed in this order, so moving a call
            ' renumbers everything after it.
            ' From AC1021 (R2007) on, a DXF file is UTF-8; $DWGCODEPAGE no longer sets its encoding.
            Using writer As New StreamWriter(filePath, False, New UTF8Encoding(False))
                ' UTF8Encoding(False) writes no byte-order mark, and append=False overwrites any
                ' existing file. _writer borrows this stream only for the life of the Using block.
                Me._writer = writer
                ' WriteHeader and WriteClasses take no handles, so WriteTables is the first
                ' section to draw from the counter after the reservations above.
                WriteHeader(doc)
                WriteClasses()
                WriteTables(doc)
                WriteBlocks(doc)
                ' This call must follow WriteBlocks. WriteBlocks leaves _currentOwner on the last
                ' user block's record, and WriteEntities resets it to *Model_Space before writing
                ' top-level entities.
                WriteEntities(doc)
                ' OBJECTS è obbligatoria in DXF 2000+ (AC1015+).
                WriteObjects()
                WriteEof()
            End Using
        End Sub

        ''' <summary>
        ''' Pre-registra gli handle dei block record prima della scrittura delle tabelle.
        ''' Registra Model_Space, Paper_Space e tutti i block definiti.
        ''' </summary>
        Private Sub PreRegisterBlockRecords(doc As DrawingDocument)
            ' I block record di sistema (*Model_Space, *Paper_Space) devono sempre esistere
            Me._blockRecordHandles("*Model_Space") = Me.NextHandle()
            ' Both system records are registered even when doc.Blocks is empty, because
            ' WriteTables and WriteBlocks look them up unconditionally. Registering them first
            ' gives them the two lowest new handles.
            Me._blockRecordHandles("*Paper_Space") = Me.NextHandle()

            ' Block user-defined
            For Each kvp In doc.Blocks
                ' Entries keyed with a system name are skipped, so the system records are not
                ' registered a second time. Because the map ignores case, names that differ only
                ' in case share one entry, and the later one overwrites the earlier handle.
                If Not IsSystemSpaceBlock(kvp.Key) Then
                    Me._blockRecordHandles(kvp.Key) = Me.NextHandle()
                End If
            Next
        End Sub

        ''' <summary>
        ''' The comparison ignores case, so "*MODEL_SPACE" also counts as a system block. The record
        ''' table, its record count and the BLOCKS section all use this test, which keeps the three
        ''' in step.
        ''' </summary>
        Private Shared Function IsSystemSpaceBlock(name As String) As Boolean
            Return String.Equals(name, "*Model_Space", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(name, "*Paper_Space", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Scansiona tutti gli handle già presenti nel documento e restituisce
        ''' il massimo numerico (letti come esadecimali).
        ''' </summary>
        Private Shared Function FindMaxExistingHandle(doc As DrawingDocument) As Integer
            ' Top-level entities, block entities and INSERT labels are all scanned, because each
            ' of them may be written with its own stored handle. Starting new handles above this
            ' maximum keeps generated handles from colliding with any stored one.
            Dim maxH As Integer = 0

            Dim updateMax = Sub(h As String)
                                Dim val As Integer
                                ' Handles are parsed as hex with the invariant culture; "2F" gives
                                ' 47. Null, empty or non-hex strings, and strings longer than
                                ' eight hex digits, fail the test or TryParse and are simply
                                ' ignored.
                                If Not String.IsNullOrEmpty(h) AndAlso Integer.TryParse(h, NumberStyles.HexNumber, CultureInfo.InvariantCulture, val) Then
                                    maxH = Math.Max(maxH, val)
                                End If
                            End Sub

            Dim processEntities = Sub(ents As IEnumerable(Of EntityBase))
                                      For Each e As EntityBase In ents
                                          updateMax(e.Handle)
                                          ' Il BlockReference può avere label attaccati: anche loro hanno handle
                                          Dim br = TryCast(e, BlockReference)
                                          If br IsNot Nothing Then
                                              ' Labels must be scanned because WriteInsertEntity
                                              ' writes each one through WriteTextEntity, and that
                                              ' reuses a non-empty label handle.
                                              For Each label In br.AttachedLabels
                                                  updateMax(label.Handle)
                                              Next
                                          End If
                                      Next
                                  End Sub

            processEntities(doc.Entities)

            ' Only the entities held directly in each block are scanned, together with the labels
            ' of INSERTs among them. An empty document yields 0, so WriteFile starts numbering at
            ' 256.
            For Each block As BlockDefinition In doc.Blocks.Values
                processEntities(block.Entities)
            Next

            Return maxH
        End Function

        ''' <summary>
        ''' Genera l'handle esadecimale successivo (contatore strettamente crescente).
        ''' Inizializzazione tramite <see cref="FindMaxExistingHandle(DrawingDocument)"/>.
        ''' </summary>
        Private Function NextHandle() As String
            ' "X" gives uppercase hex with no padding: 256 becomes "100" and 4095 becomes "FFF".
            ' The counter only moves forward during a write, so each returned string is distinct.
            Dim h As String = Me._nextHandle.ToString("X")
            Me._nextHandle += 1
            Return h
        End Function

        ' ═══════════════════════════════════════════════════════════════
        '  HEADER
        ' ═══════════════════════════════════════════════════════════════

        Private Sub WriteHeader(doc As DrawingDocument)
            WriteGroup(0, "SECTION")
            WriteGroup(2, "HEADER")

            WriteGroup(9, "$ACADVER") : WriteGroup(1, "AC1032")
            WriteGroup(9, "$ACADMAINTVER") : WriteGroup(90, "0")
            WriteGroup(9, "$DWGCODEPAGE") : WriteGroup(3, "ANSI_1252")

            WriteGroup(9, "$PSTYLEMODE") : WriteGroup(290, "1")

            WriteGroup(9, "$INSBASE") : WriteCoord(10, 0, 0, 0)
            ' Written as the integer behind doc.Units, so renumbering that enum changes the unit
            ' code that ends up in the file.
            WriteGroup(9, "$INSUNITS") : WriteGroup(70, CStr(CInt(doc.Units)))
            ' $MINICAD_DWGSCALE is a variable specific to this program, carried in group 40 and
            ' formatted with FormatDouble.
            WriteGroup(9, "$MINICAD_DWGSCALE") : WriteGroup(40, FormatDouble(doc.DrawingScale))

            ' With no bounding box, the extents default to (0,0) and (100,100). Top feeds the
            ' minimum Y and Bottom the maximum Y, which fits a rectangle whose Top is its smaller
            ' Y. For example, X=2, Y=3, width 10 and height 5 give EXTMIN (2,3) and EXTMAX (12,8).
            ' Z is fixed at 0 in both.
            Dim bbox = doc.GetBoundingBox()
            Dim minX As Double = If(bbox.HasValue, bbox.Value.Left, 0.0)
            Dim minY As Double = If(bbox.HasValue, bbox.Value.Top, 0.0)
            Dim maxX As Double = If(bbox.HasValue, bbox.Value.Right, 100.0)
            Dim maxY As Double = If(bbox.HasValue, bbox.Value.Bottom, 100.0)

            WriteGroup(9, "$EXTMIN") : WriteGroup(10, FormatDouble(minX)) : WriteGroup(20, FormatDouble(minY)) : WriteGroup(30, "0.0")
            WriteGroup(9, "$EXTMAX") : WriteGroup(10, FormatDouble(maxX)) : WriteGroup(20, FormatDouble(maxY)) : WriteGroup(30, "0.0")

            ' $CLAYER takes the document's current layer name as stored. The other current-state
            ' values (ByLayer linetype, color 256 and the Standard styles) are constants.
            WriteGroup(9, "$CLAYER") : WriteGroup(8, doc.CurrentLayer)
            WriteGroup(9, "$CELTYPE") : WriteGroup(6, "ByLayer")
            WriteGroup(9, "$CECOLOR") : WriteGroup(62, "256")
            WriteGroup(9, "$TEXTSTYLE") : WriteGroup(7, "Standard")
            WriteGroup(9, "$DIMSTYLE") : WriteGroup(2, "Standard")
            WriteGroup(9, "$CMLSTYLE") : WriteGroup(2, "Standard")
            WriteGroup(9, "$MEASUREMENT") : WriteGroup(70, "1")

            WriteGroup(9, "$HANDSEED") : WriteGroup(5, "FFFFFF")
            WriteGroup(0, "ENDSEC")
        End Sub

        ' ═══════════════════════════════════════════════════════════════
        '  CLASSES
        ' ═══════════════════════════════════════════════════════════════

        Private Sub WriteClasses()
            ' The CLASSES section is emitted with no entries, keeping the section sequence
            ' complete.
            WriteGroup(0, "SECTION")
            WriteGroup(2, "CLASSES")
            WriteGroup(0, "ENDSEC")
        End Sub

        ' ═══════════════════════════════════════════════════════════════
        '  TABLES
        ' ═══════════════════════════════════════════════════════════════

        Private Sub WriteTables(doc As DrawingDocument)
            WriteGroup(0, "SECTION")
            WriteGroup(2, "TABLES")

            ' ── VPORT ──
            Dim vportTableHandle = Me.NextHandle()
            ' Every table follows one pattern. The TABLE takes a fresh handle with owner 0, each
            ' record beneath it uses the table's handle as its 330 owner, and group 70 on the
            ' table holds the record count.
            WriteGroup(0, "TABLE") : WriteGroup(2, "VPORT") : WriteGroup(5, vportTableHandle) : WriteGroup(330, "0")
            WriteGroup(100, "AcDbSymbolTable") : WriteGroup(70, "1")
            ' A single *Active viewport with fixed view values; nothing in it depends on the
            ' document.
            WriteGroup(0, "VPORT") : WriteGroup(5, Me.NextHandle()) : WriteGroup(330, vportTableHandle)
            WriteGroup(100, "AcDbSymbolTableRecord") : WriteGroup(100, "AcDbViewportTableRecord")
            WriteGroup(2, "*Active") : WriteGroup(70, "0")
            WriteGroup(10, "0.0") : WriteGroup(20, "0.0")
            WriteGroup(11, "1.0") : WriteGroup(21, "1.0")
            WriteGroup(12, "0.0") : WriteGroup(22, "0.0") : WriteGroup(13, "0.0") : WriteGroup(23, "0.0")
            WriteGroup(14, "10.0") : WriteGroup(24, "10.0") : WriteGroup(15, "10.0") : WriteGroup(25, "10.0")
            WriteGroup(16, "0.0") : WriteGroup(26, "0.0") : WriteGroup(36, "1.0")
            WriteGroup(17, "0.0") : WriteGroup(27, "0.0") : WriteGroup(37, "0.0")
            WriteGroup(40, "100.0") : WriteGroup(41, "1.0") : WriteGroup(42, "50.0")
            WriteGroup(43, "0.0") : WriteGroup(44, "0.0") : WriteGroup(50, "0.0") : WriteGroup(51, "0.0")
            WriteGroup(71, "0") : WriteGroup(72, "1000") : WriteGroup(73, "1") : WriteGroup(74, "3")
            WriteGroup(75, "0") : WriteGroup(76, "0") : WriteGroup(77, "0") : WriteGroup(78, "0")
            WriteGroup(0, "ENDTAB")

            ' ── LTYPE ──
            Dim ltypeTableHandle = Me.NextHandle()
            WriteGroup(0, "TABLE") : WriteGroup(2, "LTYPE") : WriteGroup(5, ltypeTableHandle) : WriteGroup(330, "0")
            ' Three linetype records are written. CONTINUOUS is the linetype every LAYER record
            ' names in group 6, so it has to stay in this table.
            WriteGroup(100, "AcDbSymbolTable") : WriteGroup(70, "3")
            WriteGroup(0, "LTYPE") : WriteGroup(5, Me.NextHandle()) : WriteGroup(330, ltypeTableHandle)
            WriteGroup(100, "AcDbSymbolTableRecord") : WriteGroup(100, "AcDbLinetypeTableRecord")
            WriteGroup(2, "ByBlock") : WriteGroup(70, "0") : WriteGroup(3, "") : WriteGroup(72, "65") : WriteGroup(73, "0") : WriteGroup(40, "0.0")
            WriteGroup(0, "LTYPE") : WriteGroup(5, Me.NextHandle()) : WriteGroup(330, ltypeTableHandle)
            WriteGroup(100, "AcDbSymbolTableRecord") : WriteGroup(100, "AcDbLinetypeTableRecord")
            WriteGroup(2, "ByLayer") : WriteGroup(70, "0") : WriteGroup(3, "") : WriteGroup(72, "65") : WriteGroup(73, "0") : WriteGroup(40, "0.0")
            WriteGroup(0, "LTYPE") : WriteGroup(5, Me.NextHandle()) : WriteGroup(330, ltypeTableHandle)
            WriteGroup(100, "AcDbSymbolTableRecord") : WriteGroup(100, "AcDbLinetypeTableRecord")
            WriteGroup(2, "CONTINUOUS") : WriteGroup(70, "0") : WriteGroup(3, "Solid line") : WriteGroup(72, "65") : WriteGroup(73, "0") : WriteGroup(40, "0.0")
            WriteGroup(0, "ENDTAB")

            ' ── LAYER ──
            Dim layerTableHandle = Me.NextHandle()
            WriteGroup(0, "TABLE") : WriteGroup(2, "LAYER") : WriteGroup(5, layerTableHandle) : WriteGroup(330, "0")
            ' Group 70 is doc.Layers.Count, matching the one record written per entry. Layer flags
            ' are always 0, and the color goes through ColorToAci, so an unmapped layer color is
            ' written as 7.
            WriteGroup(100, "AcDbSymbolTable") : WriteGroup(70, CStr(doc.Layers.Count))
            For Each kvp In doc.Layers
                Dim layer = kvp.Value
                WriteGroup(0, "LAYER") : WriteGroup(5, Me.NextHandle()) : WriteGroup(330, layerTableHandle)
                WriteGroup(100, "AcDbSymbolTableRecord") : WriteGroup(100, "AcDbLayerTableRecord")
                WriteGroup(2, layer.Name) : WriteGroup(70, "0") : WriteGroup(62, CStr(DxfWriter.ColorToAci(layer.Color))) : WriteGroup(6, "CONTINUOUS")
                ' Tag 390 (PlotStyleName): riferimento al placeholder "Normal"
                ' della dictionary ACAD_PLOTSTYLENAME.
                WriteGroup(390, Me._plotStylePlaceholderHandle)
            Next
            WriteGroup(0, "ENDTAB")

            ' ── STYLE ──
            Dim styleTableHandle = Me.NextHandle()
            WriteGroup(0, "TABLE") : WriteGroup(2, "STYLE") : WriteGroup(5, styleTableHandle) : WriteGroup(330, "0")
            ' A single STANDARD text style record with fixed values.
            WriteGroup(100, "AcDbSymbolTable") : WriteGroup(70, "1")
            WriteGroup(0, "STYLE") : WriteGroup(5, Me.NextHandle()) : WriteGroup(330, styleTableHandle)
            WriteGroup(100, "AcDbSymbolTableRecord") : WriteGroup(100, "AcDbTextStyleTableRecord")
            WriteGroup(2, "STANDARD") : WriteGroup(70, "0") : WriteGroup(40, "0.0") : WriteGroup(41, "1.0")
            WriteGroup(50, "0.0") : WriteGroup(71, "0") : WriteGroup(42, "0.2") : WriteGroup(3, "txt") : WriteGroup(4, "")
            WriteGroup(0, "ENDTAB")

            ' ── VIEW, UCS vuoti ──
            Dim viewTableHandle = Me.NextHandle()
            ' VIEW and UCS are written as tables with a count of 0 and no records; each still
            ' takes its own table handle.
            WriteGroup(0, "TABLE") : WriteGroup(2, "VIEW") : WriteGroup(5, viewTableHandle) : WriteGroup(330, "0")
            WriteGroup(100, "AcDbSymbolTable") : WriteGroup(70, "0")
            WriteGroup(0, "ENDTAB")

            Dim ucsTableHandle = Me.NextHandle()
            WriteGroup(0, "TABLE") : WriteGroup(2, "UCS") : WriteGroup(5, ucsTableHandle) : WriteGroup(330, "0")
            WriteGroup(100, "AcDbSymbolTable") : WriteGroup(70, "0")
            WriteGroup(0, "ENDTAB")

            ' ── APPID ──
            Dim appidTableHandle = Me.NextHandle()
            ' MINICAD has to appear here because the XDATA written by the INSERT, wall, door and
            ' window writers and by the SKIP helpers opens with 1001 MINICAD. DXF requires each
            ' XDATA application name to be registered in APPID.
            WriteGroup(0, "TABLE") : WriteGroup(2, "APPID") : WriteGroup(5, appidTableHandle) : WriteGroup(330, "0")
            WriteGroup(100, "AcDbSymbolTable") : WriteGroup(70, "2")
            WriteGroup(0, "APPID") : WriteGroup(5, Me.NextHandle()) : WriteGroup(330, appidTableHandle)
            WriteGroup(100, "AcDbSymbolTableRecord") : WriteGroup(100, "AcDbRegAppTableRecord")
            WriteGroup(2, "ACAD") : WriteGroup(70, "0")
            WriteGroup(0, "APPID") : WriteGroup(5, Me.NextHandle()) : WriteGroup(330, appidTableHandle)
            WriteGroup(100, "AcDbSymbolTableRecord") : WriteGroup(100, "AcDbRegAppTableRecord")
            WriteGroup(2, "MINICAD") : WriteGroup(70, "0")
            WriteGroup(0, "ENDTAB")

            ' ── DIMSTYLE (minima ma conforme) ──
            Dim dimstyleTableHandle = Me.NextHandle()
            ' Both handles are taken before writing, because the table's group 340 points at the
            ' record before the record itself is written. The DIMSTYLE record carries its handle
            ' in group 105 rather than 5, as DXF specifies for this record type.
            Dim dimstyleHandle = Me.NextHandle()
            WriteGroup(0, "TABLE") : WriteGroup(2, "DIMSTYLE") : WriteGroup(5, dimstyleTableHandle) : WriteGroup(330, "0")
            WriteGroup(100, "AcDbSymbolTable") : WriteGroup(70, "1")
            WriteGroup(100, "AcDbDimStyleTable") : WriteGroup(71, "1") : WriteGroup(340, dimstyleHandle)
            WriteGroup(0, "DIMSTYLE") : WriteGroup(105, dimstyleHandle) : WriteGroup(330, dimstyleTableHandle)
            WriteGroup(100, "AcDbSymbolTableRecord") : WriteGroup(100, "AcDbDimStyleTableRecord")
            WriteGroup(2, "Standard") : WriteGroup(70, "0")
            WriteGroup(0, "ENDTAB")

            ' ── BLOCK_RECORD ──
            ' I block record vengono emessi con gli handle PRE-registrati in _blockRecordHandles.
            Dim userBlocksCount As Integer = doc.Blocks.Where(Function(kv) Not IsSystemSpaceBlock(kv.Key)).Count()
            ' The table handle is taken here, after PreRegisterBlockRecords reserved the record
            ' handles, so the table ends up numbered above its own records. Group 70 below adds
            ' the two system records to userBlocksCount, which uses the same filter as the record
            ' loop; three user blocks give 5.
            Me._blockRecordTableHandle = Me.NextHandle()

            WriteGroup(0, "TABLE")
            WriteGroup(2, "BLOCK_RECORD")
            WriteGroup(5, Me._blockRecordTableHandle)
            WriteGroup(330, "0")
            WriteGroup(100, "AcDbSymbolTable")
            WriteGroup(70, CStr(2 + userBlocksCount))

            ' Model_Space con l'handle pre-assegnato
            WriteGroup(0, "BLOCK_RECORD")
            ' This indexing throws KeyNotFoundException if PreRegisterBlockRecords has not run,
            ' which is why WriteFile calls it before any output.
            WriteGroup(5, Me._blockRecordHandles("*Model_Space"))
            WriteGroup(330, Me._blockRecordTableHandle)
            WriteGroup(100, "AcDbSymbolTableRecord")
            WriteGroup(100, "AcDbBlockTableRecord")
            WriteGroup(2, "*Model_Space")

            WriteGroup(0, "BLOCK_RECORD")
            WriteGroup(5, Me._blockRecordHandles("*Paper_Space"))
            WriteGroup(330, Me._blockRecordTableHandle)
            WriteGroup(100, "AcDbSymbolTableRecord")
            WriteGroup(100, "AcDbBlockTableRecord")
            WriteGroup(2, "*Paper_Space")

            ' Records follow the enumeration order of doc.Blocks, the same order WriteBlocks later
            ' uses for the BLOCK definitions.
            For Each kvp In doc.Blocks
                If Not IsSystemSpaceBlock(kvp.Key) Then
                    WriteGroup(0, "BLOCK_RECORD")
                    WriteGroup(5, Me._blockRecordHandles(kvp.Key))
                    WriteGroup(330, Me._blockRecordTableHandle)
                    WriteGroup(100, "AcDbSymbolTableRecord")
                    WriteGroup(100, "AcDbBlockTableRecord")
                    WriteGroup(2, kvp.Key)
                End If
            Next

            WriteGroup(0, "ENDTAB")

            WriteGroup(0, "ENDSEC")
        End Sub

        ' ═══════════════════════════════════════════════════════════════
        '  BLOCKS
        ' ═══════════════════════════════════════════════════════════════

        Private Sub WriteBlocks(doc As DrawingDocument)
            WriteGroup(0, "SECTION")
            WriteGroup(2, "BLOCKS")

            ' The two system blocks are written empty, since model-space entities go to the
            ' ENTITIES section and nothing is placed in paper space. Each still needs its
            ' BLOCK/ENDBLK pair, with two fresh handles per block.
            WriteBlockHeader("*Model_Space", 0, 0)
            WriteEndBlk("*Model_Space")

            WriteBlockHeader("*Paper_Space", 0, 0)
            WriteEndBlk("*Paper_Space")

            For Each kvp In doc.Blocks
                If Not IsSystemSpaceBlock(kvp.Key) Then
                    Dim block = kvp.Value

                    ' The base point's Z is always written as 0.
                    WriteBlockHeader(block.Name, block.BasePoint.X, block.BasePoint.Y)

                    ' Owner corrente = handle del block record: le entità del block
                    ' ricevono tag 330 = handle del block.
                    Me._currentOwner = Me._blockRecordHandles(block.Name)

                    ' The owner was looked up by block.Name, while handles were registered under
                    ' the dictionary key. The two must match, case aside, or the lookup throws.
                    ' Every entity in this loop takes the block record as its owner, including the
                    ' pieces exploded from dimensions, walls and doors.
                    For Each ent In block.Entities
                        WriteEntity(ent)
                    Next

                    WriteEndBlk(block.Name)
                End If
            Next

            WriteGroup(0, "ENDSEC")
        End Sub

        ''' <summary>
        ''' The BLOCK entity takes a fresh handle, and its 330 owner is the block record itself, not
        ''' the BLOCK_RECORD table. Groups 2 and 3 both carry the name, group 1 is left empty, and
        ''' the layer is always 0.
        ''' </summary>
        Private Sub WriteBlockHeader(name As String, bx As Double, by As Double)
            ' BLOCK header
            WriteGroup(0, "BLOCK")
            WriteGroup(5, Me.NextHandle())
            WriteGroup(330, Me._blockRecordHandles(name))
            WriteGroup(100, "AcDbEntity")
            WriteGroup(8, "0")
            WriteGroup(100, "AcDbBlockBegin")
            WriteGroup(2, name)
            WriteGroup(70, "0")
            WriteCoord(10, bx, by, 0)
            WriteGroup(3, name)
            WriteGroup(1, "")
        End Sub

        Private Sub WriteEndBlk(blockName As String)
            ' Ogni ENDBLK ha il proprio handle unico.
            WriteGroup(0, "ENDBLK")
            WriteGroup(5, Me.NextHandle())
            ' Like the header, this needs the name to be pre-registered; an unregistered name
            ' throws here.
            WriteGroup(330, Me._blockRecordHandles(blockName))
            WriteGroup(100, "AcDbEntity")
            WriteGroup(8, "0")
            WriteGroup(100, "AcDbBlockEnd")
        End Sub

        ' ═══════════════════════════════════════════════════════════════
        '  ENTITIES
        ' ═══════════════════════════════════════════════════════════════

        Private Sub WriteEntities(doc As DrawingDocument)
            WriteGroup(0, "SECTION")
            WriteGroup(2, "ENTITIES")

            ' Entità in Model_Space
            Me._currentOwner = Me._blockRecordHandles("*Model_Space")

            ' Top-level entities are written in list order through WriteEntity, with the
            ' *Model_Space record as owner.
            For Each e As EntityBase In doc.Entities
                WriteEntity(e)
            Next

            WriteGroup(0, "ENDSEC")
        End Sub

        Private Sub WriteEntity(e As EntityBase)
            ' Dispatch relies on the EntityType string, not on the runtime class. Each CType
            ' assumes the string matches the class and throws InvalidCastException otherwise. A
            ' type string not listed here writes nothing and takes no handle.
            Select Case e.EntityType()

                Case "LINE"
                    WriteLineEntity(CType(e, LineEntity))
                Case "CIRCLE"
                    WriteCircleEntity(CType(e, CircleEntity))
                Case "ARC"
                    WriteArcEntity(CType(e, ArcEntity))
                Case "LWPOLYLINE"
                    WritePolylineEntity(CType(e, PolylineEntity))
                Case "TEXT"
                    WriteTextEntity(CType(e, TextEntity))
                Case "INSERT"
                    WriteInsertEntity(CType(e, BlockReference))
                Case "DIMENSION"
                    WriteDimensionEntity(CType(e, DimensionEntity))
                Case "BOX3D"
                    WriteBox3DEntity(CType(e, BoxEntity3D))
                Case "SPHERE3D"
                    WriteSphere3DEntity(CType(e, SphereEntity3D))
                Case "CYLINDER3D"
                    WriteCylinder3DEntity(CType(e, CylinderEntity3D))
                Case "CONE3D"
                    WriteCone3DEntity(CType(e, ConeEntity3D))
                Case "MURO"
                    WriteWallEntity(CType(e, WallEntity))
                ' Both door strings share one writer. WriteDoorEntity chooses single or double
                ' leaf from e.Type, not from this string.
                Case "PORTA1", "PORTA2"
                    WriteDoorEntity(CType(e, DoorEntity))
                Case "FINESTRA"
                    WriteWindowEntity(CType(e, WindowEntity))
                Case "WIRE3D"
                    WriteWire3DEntity(CType(e, Wire3DEntity))
            End Select
        End Sub

        ''' <summary>
        ''' Usa l'handle dell'entità se disponibile, altrimenti ne genera uno nuovo.
        ''' Owner impostato dall'owner corrente.
        ''' </summary>
        Private Sub WriteEntityHeader(entityType As String, e As EntityBase, Optional subclass As String = "")
            WriteGroup(0, entityType)
            ' Usa handle preservato se non vuoto
            Dim h As String = If(String.IsNullOrEmpty(e.Handle), Me.NextHandle(), e.Handle)
            WriteGroup(5, h)
            WriteGroup(330, Me._currentOwner)
            WriteGroup(100, "AcDbEntity")
            WriteGroup(8, e.Layer)
            ' ColorToAci returns 7 both for white and for any color it does not map, and in both
            ' cases group 62 is left out entirely.
            Dim aci As Integer = DxfWriter.ColorToAci(e.EntityColor)
            If aci <> 7 Then WriteGroup(62, CStr(aci))
            ' The subclass marker comes last, so the type-specific groups the caller writes next
            ' follow it.
            If Not String.IsNullOrEmpty(subclass) Then WriteGroup(100, subclass)
        End Sub

        Private Sub WriteLineEntity(e As LineEntity)
            WriteEntityHeader("LINE", e, "AcDbLine")
            ' Each endpoint takes its Z from a separate field beside the 2D point.
            WriteCoord(10, e.StartPoint.X, e.StartPoint.Y, e.StartZ)
            WriteCoord(11, e.EndPoint.X, e.EndPoint.Y, e.EndZ)
        End Sub

        Private Sub WriteCircleEntity(e As CircleEntity)
            WriteEntityHeader("CIRCLE", e, "AcDbCircle")
            WriteCoord(10, e.Center.X, e.Center.Y, e.CenterZ)
            WriteGroup(40, FormatDouble(e.Radius))
        End Sub

        Private Sub WriteArcEntity(e As ArcEntity)
            ' An ARC writes the AcDbCircle subclass with its center and radius first, then AcDbArc
            ' with the start and end angles in degrees, in groups 50 and 51.
            WriteEntityHeader("ARC", e, "AcDbCircle")
            WriteCoord(10, e.Center.X, e.Center.Y, e.CenterZ)
            WriteGroup(40, FormatDouble(e.Radius))
            WriteGroup(100, "AcDbArc")
            WriteGroup(50, FormatDouble(e.StartAngleDeg))
            WriteGroup(51, FormatDouble(e.EndAngleDeg))
        End Sub

        Private Sub WritePolylineEntity(e As PolylineEntity)
            WriteEntityHeader("LWPOLYLINE", e, "AcDbPolyline")
            ' The vertex count goes into group 90 before any vertex, and group 70 is 1 for a
            ' closed polyline.
            WriteGroup(90, CStr(e.Vertices.Count))
            WriteGroup(70, If(e.IsClosed, "1", "0"))
            ' Per-vertex Z groups are written only when VertexZList has exactly one value per
            ' vertex. Any mismatch drops every Z group: 4 vertices with 3 Z values export as plain
            ' 2D.
            Dim hasZ = e.VertexZList.Count = e.Vertices.Count
            For i = 0 To e.Vertices.Count - 1
                WriteGroup(10, FormatDouble(e.Vertices(i).X))
                WriteGroup(20, FormatDouble(e.Vertices(i).Y))
                If hasZ Then WriteGroup(30, FormatDouble(e.VertexZList(i)))
            Next
        End Sub

        Private Sub WriteTextEntity(e As TextEntity)
            WriteEntityHeader("TEXT", e, "AcDbText")
            ' Text Z is always 0.
            WriteCoord(10, e.InsertionPoint.X, e.InsertionPoint.Y, 0.0)
            WriteGroup(40, FormatDouble(e.Height))
            WriteGroup(1, e.TextContent)
            ' A rotation of 0.001 degrees or less in magnitude is omitted.
            If Math.Abs(e.RotationDeg) > 0.001 Then WriteGroup(50, FormatDouble(e.RotationDeg))
            Dim hAlign = e.HorizontalAlignment
            Dim vAlign = e.VerticalAlignment
            If hAlign <> 0 Then WriteGroup(72, CStr(hAlign))
            ' Group 11 is written whenever either alignment is nonzero, and it repeats the
            ' insertion point. When both alignments are 0, only group 10 positions the text. Group
            ' 72 goes before the second AcDbText marker and group 73 after it, following the TEXT
            ' layout.
            If hAlign <> 0 OrElse vAlign <> 0 Then WriteCoord(11, e.InsertionPoint.X, e.InsertionPoint.Y, 0.0)
            WriteGroup(100, "AcDbText")
            If vAlign <> 0 Then WriteGroup(73, CStr(vAlign))
        End Sub

        ''' <summary>
        ''' BlockReference -> INSERT. Usa l'handle preservato del BlockReference.
        ''' </summary>
        Private Sub WriteInsertEntity(e As BlockReference)
            ' Usa handle preservato se non vuoto
            Dim h As String = If(String.IsNullOrEmpty(e.Handle), Me.NextHandle(), e.Handle)

            ' The header is written inline, with the same layout as WriteEntityHeader, because the
            ' handle h is also needed for the label XDATA further down.
            WriteGroup(0, "INSERT")
            WriteGroup(5, h)
            WriteGroup(330, Me._currentOwner)
            WriteGroup(100, "AcDbEntity")
            WriteGroup(8, e.Layer)
            Dim aci As Integer = DxfWriter.ColorToAci(e.EntityColor)
            If aci <> 7 Then WriteGroup(62, CStr(aci))
            WriteGroup(100, "AcDbBlockReference")
            WriteGroup(2, e.BlockName)
            WriteCoord(10, e.InsertionPoint.X, e.InsertionPoint.Y, e.InsertionZ)

            ' Scales within 0.0001 of 1 and rotations within 0.001 degrees of 0 are omitted. A
            ' ScaleX of 1.00005 writes no group 41.
            If Math.Abs(e.ScaleX - 1.0) > 0.0001 Then WriteGroup(41, FormatDouble(e.ScaleX))
            If Math.Abs(e.ScaleY - 1.0) > 0.0001 Then WriteGroup(42, FormatDouble(e.ScaleY))
            If Math.Abs(e.RotationDeg) > 0.001 Then WriteGroup(50, FormatDouble(e.RotationDeg))

            ' Attributes travel as XDATA only when the array holds exactly five entries; Nothing
            ' or any other length writes none. Null entries become empty strings, so each value
            ' keeps its position.
            If e.Attributes IsNot Nothing AndAlso e.Attributes.Length = 5 Then
                WriteGroup(1001, "MINICAD")
                For Each attr In e.Attributes
                    WriteGroup(1000, If(attr, ""))
                Next
            End If

            ' Each label becomes a separate TEXT entity right after the INSERT, with the same
            ' owner. The XDATA appended after WriteTextEntity returns belongs to that TEXT and
            ' points back to the INSERT: an INSERT handle of "2A" gives "LABEL:2A".
            For Each label In e.AttachedLabels
                WriteTextEntity(label)
                WriteGroup(1001, "MINICAD")
                WriteGroup(1000, String.Format("LABEL:{0}", h))
            Next
        End Sub

        Private Sub WriteDimensionEntity(e As DimensionEntity)
            ' No DIMENSION entity is written. Each supported type is exploded into LINE,
            ' LWPOLYLINE, ARC and TEXT entities with fresh handles, and a DimType not listed
            ' writes nothing.
            Select Case e.DimType

                Case DimensionType.Allineata, DimensionType.Lineare
                    WriteDimensionAlignedLinear(e)
                Case DimensionType.Angolare
                    WriteDimensionAngular(e)
                Case DimensionType.Diametro
                    WriteDimensionDiameter(e)
            End Select
        End Sub

        ''' <summary>
        ''' Quota allineata/lineare esplosa in linee, frecce e testo.
        ''' </summary>
        Private Sub WriteDimensionAlignedLinear(e As DimensionEntity)
            ' Vettori di direzione: d1 lungo la linea di quota, d2 lungo le linee di estensione
            Dim d1, d2 As PointF
            ' Linear dimensions fix the directions to the axes: horizontal uses d1=(1,0) and
            ' d2=(0,-1), vertical uses d1=(0,1) and d2=(-1,0). Aligned dimensions take both
            ' vectors from GetDirectionsP1P2.
            If e.DimType = DimensionType.Lineare Then
                If e.LinearIsHorizontal Then
                    d1 = New PointF(1, 0) : d2 = New PointF(0, -1)
                Else
                    d1 = New PointF(0, 1) : d2 = New PointF(-1, 0)
                End If
            Else
                e.GetDirectionsP1P2(d1, d2)
            End If

            ' A zero d1 gives no usable direction, so the dimension writes nothing and takes no
            ' handle.
            If d1.X = 0 AndAlso d1.Y = 0 Then Return

            ' Estremi della linea di quota
            Dim dp1, dp2 As PointF
            e.GetOffsetDimLine(dp1, dp2)

            ' Math.Sign puts the gap and overshoot on the side of the offset. With Offset -5 and
            ' ExtLineGap 1, eg is -1, so each extension line starts 1 unit from its point in the
            ' -d2 direction. With Offset 0, s is 0, and the lines run exactly from each point to
            ' the dimension line.
            Dim s As Double = Math.Sign(e.Offset)
            Dim eg As Double = e.ExtLineGap * s
            Dim eo As Double = e.ExtLineOvershoot * s

            Dim lyr As String = e.Layer
            Dim col As Color = e.EntityColor

            ' Linee di estensione
            WriteDimLine(lyr, col, e.Point1.X + d2.X * eg, e.Point1.Y + d2.Y * eg, dp1.X + d2.X * eo, dp1.Y + d2.Y * eo)
            WriteDimLine(lyr, col, e.Point2.X + d2.X * eg, e.Point2.Y + d2.Y * eg, dp2.X + d2.X * eo, dp2.Y + d2.Y * eo)

            WriteDimLine(lyr, col, dp1.X, dp1.Y, dp2.X, dp2.Y)
            ' The tips sit at the ends of the dimension line. Their bases are shifted toward the
            ' middle along d1 (oriented from dp1 to dp2), so both arrows point outward.
            Dim sa As Double = If((dp2.X - dp1.X) * d1.X + (dp2.Y - dp1.Y) * d1.Y < 0, -1.0, 1.0)
            ' Example: with dp1=(0,0), dp2=(10,0) and d1=(1,0), the dot product is 10, so sa is 1.
            ' The first arrow's base moves toward +X and the second's toward -X. Were dp2 at
            ' (-10,0), sa would be -1 and both shifts would reverse.
            WriteDimArrow(lyr, col, dp1.X, dp1.Y, d1.X * sa, d1.Y * sa, e.ArrowSize)
            WriteDimArrow(lyr, col, dp2.X, dp2.Y, -d1.X * sa, -d1.Y * sa, e.ArrowSize)

            Dim dist As Double
            If e.DimType = DimensionType.Lineare Then
                ' A linear dimension measures only along its axis: P1=(0,0) and P2=(3,4) give 3
                ' when horizontal and 4 when vertical. Aligned dimensions use MeasuredLength.
                dist = If(e.LinearIsHorizontal, Math.Abs(e.Point2.X - e.Point1.X), Math.Abs(e.Point2.Y - e.Point1.Y))
            Else
                dist = e.MeasuredLength
            End If

            Dim imidX As Double = (dp1.X + dp2.X) / 2.0F
            Dim imidY As Double = (dp1.Y + dp2.Y) / 2.0F
            ' The value is placed at the midpoint of the dimension line with two decimals.
            ' String.Format here uses the current culture, unlike FormatDouble, so the decimal
            ' separator follows the machine's settings.
            Dim t As New TextEntity(New PointF(CSng(imidX), CSng(imidY)), String.Format("{0:F2}", dist), e.TextHeight)
            t.Layer = lyr
            t.EntityColor = col
            ' The text follows the dimension line direction. Example: d1 = (0,1) gives 90 degrees.
            t.RotationDeg = Math.Atan2(d1.Y, d1.X) * 180.0 / Math.PI
            WriteTextEntity(t)
        End Sub

        ''' <summary>
        ''' Esportazione di quote angolari.
        ''' </summary>
        Private Sub WriteDimensionAngular(e As DimensionEntity)
            Dim lyr As String = e.Layer
            Dim col As Color = e.EntityColor

            ' Raggi dal vertice ai due punti
            WriteDimLine(lyr, col, e.Point1.X, e.Point1.Y, e.Point2.X, e.Point2.Y)
            WriteDimLine(lyr, col, e.Point1.X, e.Point1.Y, e.Point3.X, e.Point3.Y)

            Dim angVtx As PointF, angR As Double, startDeg As Double
            Dim endDeg As Double, ang As Double, textPos As PointF
            ' The arc's center, radius and angles, the measured angle and the text position all
            ' come from GetAngularGeometry. This method only turns them into an ARC and a TEXT.
            e.GetAngularGeometry(angVtx, angR, startDeg, endDeg, ang, textPos)

            ' Arco della quota
            Dim ar As New ArcEntity(angVtx, angR, startDeg, endDeg)
            ar.Layer = lyr : ar.EntityColor = col
            WriteArcEntity(ar)

            ' One decimal followed by a degree sign, in the current culture. No rotation is set on
            ' this text.
            Dim tTxt As New TextEntity(textPos, String.Format("{0:F1}°", ang), e.TextHeight)
            tTxt.Layer = lyr : tTxt.EntityColor = col
            WriteTextEntity(tTxt)
        End Sub

        Private Sub WriteDimensionDiameter(e As DimensionEntity)
            Dim p1, p2 As New PointF()

            Dim r As Double = Dist2D(e.Point1, e.Point2)
            ' dy holds the X difference and dx the Y difference, so ln equals r and (dy/ln, dx/ln)
            ' is the unit vector from Point1 toward Point2. Coincident points, with a length under
            ' 1e-10, write nothing.
            Dim dy As Double = e.Point2.X - e.Point1.X, dx As Double = e.Point2.Y - e.Point1.Y
            Dim ln As Double = Math.Sqrt(dy * dy + dx * dx)
            If ln < 0.0000000001 Then Return

            Dim ux As Double = dy / ln, uy As Double = dx / ln
            e.GetDiameterEnds(p1, p2)

            Dim lyr As String = e.Layer
            Dim col As Color = e.EntityColor

            WriteDimLine(lyr, col, p1.X, p1.Y, p2.X, p2.Y)
            ' The dimension line and arrows use the ends returned by GetDiameterEnds. The arrow at
            ' p1 gets -u and the one at p2 gets +u.
            WriteDimArrow(lyr, col, p1.X, p1.Y, -ux, -uy, e.ArrowSize)
            WriteDimArrow(lyr, col, p2.X, p2.Y, ux, uy, e.ArrowSize)

            ' The text sits 40% of the radius from Point1 along u and shows twice the radius, so
            ' r=5 gives "Ø10.00" in the current culture. Its rotation is u's angle: u=(0,1) gives
            ' 90 degrees.
            Dim txtPos As New PointF(CSng(e.Point1.X + ux * r * 0.4), CSng(e.Point1.Y + uy * r * 0.4))
            Dim t As New TextEntity(txtPos, "Ø" & String.Format("{0:F2}", r * 2), e.TextHeight)
            t.Layer = lyr : t.EntityColor = col
            t.RotationDeg = Math.Atan2(uy, ux) * 180.0 / Math.PI

            WriteTextEntity(t)
        End Sub

        Private Shared Function Dist2D(a As PointF, b As PointF) As Double
            Dim dx As Double = b.X - a.X, dy As Double = b.Y - a.Y
            Return Math.Sqrt(dx * dx + dy * dy)
        End Function

        ' ─── helper linee e triangoli DIMENSION ───

        Private Sub WriteDimLine(lyr As String, col As Color, x1 As Double, y1 As Double, x2 As Double, y2 As Double)
            ' Each line takes a fresh handle and Z 0, and is owned by _currentOwner, so inside a
            ' block definition the pieces belong to that block.
            WriteGroup(0, "LINE") : WriteGroup(5, Me.NextHandle()) : WriteGroup(330, Me._currentOwner)
            WriteGroup(100, "AcDbEntity") : WriteGroup(8, lyr)
            Dim aci As Integer = DxfWriter.ColorToAci(col) : If aci <> 7 Then WriteGroup(62, CStr(aci))
            WriteGroup(100, "AcDbLine") : WriteCoord(10, x1, y1, 0) : WriteCoord(11, x2, y2, 0)
        End Sub

        ''' <summary>
        ''' Freccia isoscele: apice sul punto (tx,ty), base spostata lungo la direzione (udx,udy).
        ''' Base perpendicolare alla direzione.
        ''' </summary>
        Private Sub WriteDimArrow(lyr As String, col As Color, tx As Double, ty As Double, udx As Double, udy As Double, sz As Double)
            ' Example: tip (0,0), direction (1,0) and size 2 give a base center of (2,0), a
            ' half-width of 0.6 and base corners (2,0.6) and (2,-0.6). A direction that is not
            ' unit length scales both the base distance and the width.
            Dim cx As Double = tx + udx * sz, cy As Double = ty + udy * sz
            Dim hw As Double = sz * 0.3
            Dim b1x As Double = cx + (-udy) * hw, b1y As Double = cy + udx * hw
            Dim b2x As Double = cx - (-udy) * hw, b2y As Double = cy - udx * hw

            WriteGroup(0, "LWPOLYLINE") : WriteGroup(5, Me.NextHandle()) : WriteGroup(330, Me._currentOwner)
            WriteGroup(100, "AcDbEntity") : WriteGroup(8, lyr)
            Dim aci As Integer = DxfWriter.ColorToAci(col) : If aci <> 7 Then WriteGroup(62, CStr(aci))
            ' A closed three-vertex polyline, listed as tip then the two base corners, with no Z.
            WriteGroup(100, "AcDbPolyline") : WriteGroup(90, "3") : WriteGroup(70, "1")
            WriteGroup(10, FormatDouble(tx)) : WriteGroup(20, FormatDouble(ty))
            WriteGroup(10, FormatDouble(b1x)) : WriteGroup(20, FormatDouble(b1y))
            WriteGroup(10, FormatDouble(b2x)) : WriteGroup(20, FormatDouble(b2y))
        End Sub

        ' ═══════════════════════════════════════════════════════════════
        '  WALL / DOOR / WINDOW
        ' ═══════════════════════════════════════════════════════════════

        ''' <summary>
        ''' MURO -> LWPOLYLINE del primo offset con i dati del muro in XDATA.
        '''
        ''' Muro aperto: polyline aperta (70=0) più le chiusure di testa come linee SKIP.
        ''' Muro chiuso: polyline chiusa (70=1), nessuna chiusura di testa.
        ''' </summary>
        Private Sub WriteWallEntity(e As WallEntity)
            ' A centerline with fewer than two points writes nothing and takes no handle. ho is
            ' the half-width, so each offset polyline lies ho from the centerline.
            If e.Centerline.Count < 2 Then Return
            Dim ho = CSng(e.Width / 2.0)
            Dim closed = e.IsClosed
            Dim off1 As PointF() = Nothing, off2 As PointF() = Nothing
            If closed Then
                ' The closed flag selects the offset routine. It is also written as group 70 and
                ' as the last field of the MURO record.
                WallEntity.ComputeClosedOffsetPolylines(e.Centerline, ho, off1, off2)
            Else
                WallEntity.ComputeOffsetPolylines(e.Centerline, ho, off1, off2)
            End If

            Dim lyr = e.Layer, col = e.EntityColor, aci = ColorToAci(col)
            Dim smp = If(closed, "1", "0")
            ' The first offset is the carrier: it keeps the wall's stored handle when non-empty
            ' and holds the wall parameters in its XDATA.
            WriteGroup(0, "LWPOLYLINE") : WriteGroup(5, If(String.IsNullOrEmpty(e.Handle), Me.NextHandle(), e.Handle))
            WriteGroup(330, Me._currentOwner) : WriteGroup(100, "AcDbEntity") : WriteGroup(8, lyr)
            If aci <> 7 Then WriteGroup(62, CStr(aci))
            WriteGroup(100, "AcDbPolyline") : WriteGroup(90, CStr(off1.Length)) : WriteGroup(70, smp)
            For Each p In off1 : WriteGroup(10, FormatDouble(p.X)) : WriteGroup(20, FormatDouble(p.Y)) : Next
            WriteGroup(1001, "MINICAD")
            ' Example: width 0.3, height 2.7 and an open wall give "MURO:0.3:2.7:0", followed by
            ' one "P:x:y" string per centerline point in order, such as "P:0:0" and "P:5:0".
            ' FormatDouble keeps the dot separator, so a decimal comma never appears beside the
            ' colons.
            WriteGroup(1000, String.Format("MURO:{0}:{1}:{2}", FormatDouble(e.Width), FormatDouble(e.ZHeight), smp))
            For Each c In e.Centerline : WriteGroup(1000, String.Format("P:{0}:{1}", FormatDouble(c.X), FormatDouble(c.Y))) : Next

            ' The second offset is written as a SKIP polyline. For open walls, two SKIP lines join
            ' the first points and the last points of the offsets, closing the outline at both
            ' ends, which assumes both offset arrays are non-empty.
            WriteSkipLwPolyline(lyr, col, off2, closed)
            If Not closed Then
                WriteSkipLine(lyr, col, off1(0).X, off1(0).Y, off2(0).X, off2(0).Y)
                WriteSkipLine(lyr, col, off1(off1.Length - 1).X, off1(off1.Length - 1).Y, off2(off2.Length - 1).X, off2(off2.Length - 1).Y)
            End If
        End Sub

        ' ─── 3D wireframe helpers ─────────────────────────────────────────────
        ''' <summary>Scrive un segmento 3D (LINE con Z).</summary>
        Private Sub Write3DLine(layer As String, color As Color,
                                x1 As Double, y1 As Double, z1 As Double,
                                x2 As Double, y2 As Double, z2 As Double)
            ' Each 3D segment takes a fresh handle and writes all six coordinates explicitly.
            WriteGroup(0, "LINE")
            WriteGroup(5, Me.NextHandle())
            WriteGroup(330, Me._currentOwner)
            WriteGroup(100, "AcDbEntity")
            WriteGroup(8, layer)
            Dim aci As Integer = DxfWriter.ColorToAci(color)
            If aci <> 7 Then WriteGroup(62, CStr(aci))
            WriteGroup(100, "AcDbLine")
            WriteGroup(10, FormatDouble(x1))
            WriteGroup(20, FormatDouble(y1))
            WriteGroup(30, FormatDouble(z1))
            WriteGroup(11, FormatDouble(x2))
            WriteGroup(21, FormatDouble(y2))
            WriteGroup(31, FormatDouble(z2))
        End Sub

        ''' <summary>Scrive una circonferenza come 24 segmenti 3D.</summary>
        Private Sub Write3DCircleAsLines(layer As String, color As Color,
                                          cx As Double, cy As Double, cz As Double,
                                          r As Double, normalAxis As Char)
            ' 24 segments of 15 degrees each; the last segment ends at 2π, which closes the loop.
            ' "Y" draws in the XZ plane at cy, "Z" in the XY plane at cz, and any other character
            ' in the YZ plane at cx.
            Const nSeg = 24
            For i = 0 To nSeg - 1
                Dim a1 = 2 * Math.PI * i / nSeg
                Dim a2 = 2 * Math.PI * (i + 1) / nSeg
                Select Case normalAxis
                    Case "Y"c
                        Dim x1 = cx + r * Math.Cos(a1), z1 = cz + r * Math.Sin(a1)
                        Dim x2 = cx + r * Math.Cos(a2), z2 = cz + r * Math.Sin(a2)
                        Write3DLine(layer, color, x1, cy, z1, x2, cy, z2)
                    Case "Z"c
                        Dim x1 = cx + r * Math.Cos(a1), y1 = cy + r * Math.Sin(a1)
                        Dim x2 = cx + r * Math.Cos(a2), y2 = cy + r * Math.Sin(a2)
                        Write3DLine(layer, color, x1, y1, cz, x2, y2, cz)
                    Case Else
                        Dim y1 = cy + r * Math.Cos(a1), z1 = cz + r * Math.Sin(a1)
                        Dim y2 = cy + r * Math.Cos(a2), z2 = cz + r * Math.Sin(a2)
                        Write3DLine(layer, color, cx, y1, z1, cx, y2, z2)
                End Select
            Next
        End Sub

        ' ─── Scatola 3D ───────────────────────────────────────────────────────
        Private Sub WriteBox3DEntity(e As BoxEntity3D)
            ' The box is centered on its center point in all three axes: a Width of 10 spans cx-5
            ' to cx+5. It always gives 12 lines: the bottom ring at cz-hh, the top ring at cz+hh
            ' and four vertical edges.
            Dim hw As Double = e.Width / 2, hd As Double = e.Depth / 2, hh As Double = e.Height / 2
            Dim cx As Double = e.CenterX, cy As Double = e.CenterY, cz As Double = e.CenterZ
            Dim ly As String = e.Layer, co As Color = e.EntityColor
            Write3DLine(ly, co, cx - hw, cy - hd, cz - hh, cx + hw, cy - hd, cz - hh)
            Write3DLine(ly, co, cx + hw, cy - hd, cz - hh, cx + hw, cy + hd, cz - hh)
            Write3DLine(ly, co, cx + hw, cy + hd, cz - hh, cx - hw, cy + hd, cz - hh)
            Write3DLine(ly, co, cx - hw, cy + hd, cz - hh, cx - hw, cy - hd, cz - hh)
            Write3DLine(ly, co, cx - hw, cy - hd, cz + hh, cx + hw, cy - hd, cz + hh)
            Write3DLine(ly, co, cx + hw, cy - hd, cz + hh, cx + hw, cy + hd, cz + hh)
            Write3DLine(ly, co, cx + hw, cy + hd, cz + hh, cx - hw, cy + hd, cz + hh)
            Write3DLine(ly, co, cx - hw, cy + hd, cz + hh, cx - hw, cy - hd, cz + hh)
            Write3DLine(ly, co, cx - hw, cy - hd, cz - hh, cx - hw, cy - hd, cz + hh)
            Write3DLine(ly, co, cx + hw, cy - hd, cz - hh, cx + hw, cy - hd, cz + hh)
            Write3DLine(ly, co, cx + hw, cy + hd, cz - hh, cx + hw, cy + hd, cz + hh)
            Write3DLine(ly, co, cx - hw, cy + hd, cz - hh, cx - hw, cy + hd, cz + hh)
        End Sub

        ' ─── Sfera 3D ─────────────────────────────────────────────────────────
        Private Sub WriteSphere3DEntity(e As SphereEntity3D)
            Dim ly As String = e.Layer, co As Color = e.EntityColor
            ' Three circles through the center in the XY, XZ and YZ planes give 72 lines.
            Write3DCircleAsLines(ly, co, e.CenterX, e.CenterY, e.CenterZ, e.Radius, "Z"c)
            Write3DCircleAsLines(ly, co, e.CenterX, e.CenterY, e.CenterZ, e.Radius, "Y"c)
            Write3DCircleAsLines(ly, co, e.CenterX, e.CenterY, e.CenterZ, e.Radius, "X"c)
        End Sub

        ' ─── Cilindro 3D ──────────────────────────────────────────────────────
        Private Sub WriteCylinder3DEntity(e As CylinderEntity3D)
            Dim ly As String = e.Layer, co As Color = e.EntityColor
            ' CenterZ is the base here, not the middle: CenterZ 0 with Height 3 gives circles at Z
            ' 0 and 3. Four vertical lines at 0, 90, 180 and 270 degrees join them, for 52 lines
            ' in total.
            Dim cz As Double = e.CenterZ, cz2 As Double = e.CenterZ + e.Height
            Write3DCircleAsLines(ly, co, e.CenterX, e.CenterY, cz, e.Radius, "Z"c)
            Write3DCircleAsLines(ly, co, e.CenterX, e.CenterY, cz2, e.Radius, "Z"c)
            Dim azis = New Double() {0, Math.PI / 2, Math.PI, 3 * Math.PI / 2}
            For Each ang In azis
                Dim ax = e.CenterX + e.Radius * Math.Cos(ang), ay = e.CenterY + e.Radius * Math.Sin(ang)
                Write3DLine(ly, co, ax, ay, cz, ax, ay, cz2)
            Next
        End Sub

        ' ─── Cono 3D ──────────────────────────────────────────────────────────
        Private Sub WriteCone3DEntity(e As ConeEntity3D)
            Dim ly As String = e.Layer, co As Color = e.EntityColor
            ' The base circle lies at CenterZ and the apex above the center at CenterZ+Height.
            ' Four lines run from the base at 0, 90, 180 and 270 degrees to the apex, for 28 lines
            ' in total.
            Dim cz As Double = e.CenterZ, cz2 As Double = e.CenterZ + e.Height
            Write3DCircleAsLines(ly, co, e.CenterX, e.CenterY, cz, e.Radius, "Z"c)
            Dim azis = New Double() {0, Math.PI / 2, Math.PI, 3 * Math.PI / 2}
            For Each ang In azis
                Dim ax = e.CenterX + e.Radius * Math.Cos(ang)
                Dim ay = e.CenterY + e.Radius * Math.Sin(ang)
                Write3DLine(ly, co, ax, ay, cz, e.CenterX, e.CenterY, cz2)
            Next
        End Sub


        ''' <summary>
        ''' PORTA -> LINE con i dati parametrici in XDATA
        ''' (tipo, punto di inserimento, direzione muro, spessore muro, altezza, larghezza, cardine).
        ''' Contorno del vano, battenti e archi di apertura come entità SKIP.
        ''' </summary>
        Private Sub WriteDoorEntity(e As DoorEntity)
            Dim a, b, c, d As PointF
            ' Only the side A-B carries the door data. B-D, D-C and C-A close the opening as SKIP
            ' lines.
            e.ComputePlanCorners(a, b, c, d)

            Dim lyr = e.Layer, col = e.EntityColor, aci = ColorToAci(col)
            Dim typeStr = If(e.Type = DoorType.SingleLeaf, "PORTA1", "PORTA2")
            Dim hingestr = If(e.HingeOnLeft, "1", "0")

            ' Lato A-B del vano con i dati della porta
            WriteGroup(0, "LINE") : WriteGroup(5, If(String.IsNullOrEmpty(e.Handle), Me.NextHandle(), e.Handle))
            WriteGroup(330, Me._currentOwner) : WriteGroup(100, "AcDbEntity") : WriteGroup(8, lyr)
            If aci <> 7 Then WriteGroup(62, CStr(aci))
            WriteGroup(100, "AcDbLine") : WriteCoord(10, a.X, a.Y, 0) : WriteCoord(11, b.X, b.Y, 0)
            WriteGroup(1001, "MINICAD")
            ' Nine colon-separated fields, for example
            ' "PORTA1:x:y:dirX:dirY:wallWidth:height:width:1". The leading type comes from e.Type
            ' rather than from the EntityType string.
            WriteGroup(1000, String.Format("{0}:{1}:{2}:{3}:{4}:{5}:{6}:{7}:{8}", typeStr, FormatDouble(e.InsertionPoint.X), FormatDouble(e.InsertionPoint.Y), FormatDouble(e.WallDirX), FormatDouble(e.WallDirY), FormatDouble(e.WallWidth), FormatDouble(e.DoorHeight), FormatDouble(e.DoorWidth), hingestr))

            WriteSkipLine(lyr, col, b.X, b.Y, d.X, d.Y)
            WriteSkipLine(lyr, col, d.X, d.Y, c.X, c.Y)
            WriteSkipLine(lyr, col, c.X, c.Y, a.X, a.Y)

            ' Battenti e archi di apertura
            Dim hw As Single = CSng(e.DoorWidth / 2), hd As Single = CSng(e.WallWidth / 2)
            If e.Type = DoorType.SingleLeaf Then
                ' Example: DoorWidth 0.9 with the hinge on the left puts the hinge at local
                ' (-0.45, hd). The leaf tip lies at 45 degrees, at (-0.45+0.636, hd+0.636) =
                ' (0.186, hd+0.636), and the arc runs from 45 to 0 degrees. A right hinge mirrors
                ' this with 135 and 180 degrees.
                Dim lx As Single = If(e.HingeOnLeft, -hw, hw)
                Dim sd As Double = If(e.HingeOnLeft, 45, 135), ed As Double = If(e.HingeOnLeft, 0, 180)
                Dim r As Single = CSng(e.DoorWidth)
                Dim hinge = e.LocalToWorld(lx, hd)
                Dim tip = e.LocalToWorld(lx + CSng(r * Math.Cos(sd * Math.PI / 180)), hd + CSng(r * Math.Sin(sd * Math.PI / 180)))
                WriteSkipLine(lyr, col, hinge.X, hinge.Y, tip.X, tip.Y)
                WriteSkipArcPolyline(lyr, col, e.ArcPoints(lx, hd, r, sd, ed))
            Else
                ' PORTA2: due battenti simmetrici
                ' Ciascuna anta lunga dw/2 (copre metà della luce), con cardini ai lati del vano
                Dim rr As Single = CSng(e.DoorWidth / 2)
                ' The left leaf hinges at (-hw, hd), opens at 45 degrees and sweeps an arc from 45
                ' to 0. The right leaf hinges at (hw, hd), opens at 135 degrees and sweeps from
                ' 135 to 180. Each has radius DoorWidth/2, so the two leaves meet in the middle
                ' when closed.
                Dim f = e.LocalToWorld(-hw, hd), eg = e.LocalToWorld(-hw + CSng(rr * Math.Cos(Math.PI / 4)), hd + CSng(rr * Math.Sin(Math.PI / 4)))
                WriteSkipLine(lyr, col, f.X, f.Y, eg.X, eg.Y)
                WriteSkipArcPolyline(lyr, col, e.ArcPoints(-hw, hd, rr, 45.0, 0.0))
                Dim k = e.LocalToWorld(hw, hd), ll = e.LocalToWorld(hw + CSng(rr * Math.Cos(3 * Math.PI / 4)), hd + CSng(rr * Math.Sin(3 * Math.PI / 4)))
                WriteSkipLine(lyr, col, k.X, k.Y, ll.X, ll.Y)
                WriteSkipArcPolyline(lyr, col, e.ArcPoints(hw, hd, rr, 135.0, 180.0))
            End If
        End Sub

        ''' <summary>FINESTRA -> LINE con i dati parametrici in XDATA, contorno e diagonali come SKIP.</summary>
        Private Sub WriteWindowEntity(e As WindowEntity)
            Dim a, b, c, d As PointF
            e.ComputePlanCorners(a, b, c, d)
            Dim lyr = e.Layer, col = e.EntityColor, aci = ColorToAci(col)
            ' As with doors, side A-B is the carrier and keeps the window's stored handle when
            ' non-empty.
            WriteGroup(0, "LINE") : WriteGroup(5, If(String.IsNullOrEmpty(e.Handle), Me.NextHandle(), e.Handle))
            WriteGroup(330, Me._currentOwner) : WriteGroup(100, "AcDbEntity") : WriteGroup(8, lyr)
            If aci <> 7 Then WriteGroup(62, CStr(aci))
            WriteGroup(100, "AcDbLine") : WriteCoord(10, a.X, a.Y, 0) : WriteCoord(11, b.X, b.Y, 0)
            WriteGroup(1001, "MINICAD")
            ' "FINESTRA" followed by eight numeric fields formatted with FormatDouble, joined by
            ' colons.
            WriteGroup(1000, String.Format("FINESTRA:{0}:{1}:{2}:{3}:{4}:{5}:{6}:{7}", FormatDouble(e.InsertionPoint.X), FormatDouble(e.InsertionPoint.Y), FormatDouble(e.WallDirX), FormatDouble(e.WallDirY), FormatDouble(e.WallWidth), FormatDouble(e.SillHeight), FormatDouble(e.WindowHeight), FormatDouble(e.WindowWidth)))

            WriteSkipLine(lyr, col, b.X, b.Y, d.X, d.Y)
            WriteSkipLine(lyr, col, d.X, d.Y, c.X, c.Y)
            WriteSkipLine(lyr, col, c.X, c.Y, a.X, a.Y)
            ' Diagonali
            WriteSkipLine(lyr, col, a.X, a.Y, d.X, d.Y)
            ' The diagonals A-D and B-C draw a cross inside the outline, so each window produces
            ' six entities.
            WriteSkipLine(lyr, col, b.X, b.Y, c.X, c.Y)
        End Sub

        ''' <summary>
        ''' LINE marcata in XDATA con "SKIP" (geometria ausiliaria).
        ''' </summary>
        Private Sub WriteSkipLine(lyr As String, col As Color, x1 As Double, y1 As Double, x2 As Double, y2 As Double)
            ' A SKIP line takes a fresh handle, has Z 0 and carries a single "SKIP" string in its
            ' XDATA, marking it as geometry separate from the carrier entity.
            WriteGroup(0, "LINE") : WriteGroup(5, Me.NextHandle()) : WriteGroup(330, Me._currentOwner)
            WriteGroup(100, "AcDbEntity") : WriteGroup(8, lyr)
            Dim aci = ColorToAci(col) : If aci <> 7 Then WriteGroup(62, CStr(aci))
            WriteGroup(100, "AcDbLine") : WriteCoord(10, x1, y1, 0) : WriteCoord(11, x2, y2, 0)
            WriteGroup(1001, "MINICAD") : WriteGroup(1000, "SKIP")
        End Sub

        ''' <summary>
        ''' LWPOLYLINE marcata "SKIP". Non viene scritta se ha meno di 2 punti.
        ''' </summary>
        Private Sub WriteSkipLwPolyline(lyr As String, col As Color, pts As IEnumerable(Of PointF), closed As Boolean)
            ' ToList enumerates the points once, so the count and the vertex loop see the same
            ' points. Fewer than two points write nothing and take no handle.
            Dim lst = pts.ToList()
            If lst.Count < 2 Then Return
            WriteGroup(0, "LWPOLYLINE") : WriteGroup(5, Me.NextHandle()) : WriteGroup(330, Me._currentOwner)
            WriteGroup(100, "AcDbEntity") : WriteGroup(8, lyr)
            Dim aci = ColorToAci(col) : If aci <> 7 Then WriteGroup(62, CStr(aci))
            WriteGroup(100, "AcDbPolyline") : WriteGroup(90, CStr(lst.Count)) : WriteGroup(70, If(closed, "1", "0"))
            For Each p In lst : WriteGroup(10, FormatDouble(p.X)) : WriteGroup(20, FormatDouble(p.Y)) : Next
            WriteGroup(1001, "MINICAD") : WriteGroup(1000, "SKIP")
        End Sub

        ''' <summary>
        ''' Arco come LWPOLYLINE aperta marcata "SKIP". Non viene scritta se ha meno di 2 punti.
        ''' </summary>
        Private Sub WriteSkipArcPolyline(lyr As String, col As Color, pts As IEnumerable(Of PointF))
            ' Same as WriteSkipLwPolyline, except the polyline is always open (group 70 = 0).
            Dim lst = pts.ToList()
            If lst.Count < 2 Then Return
            WriteGroup(0, "LWPOLYLINE") : WriteGroup(5, Me.NextHandle()) : WriteGroup(330, Me._currentOwner)
            WriteGroup(100, "AcDbEntity") : WriteGroup(8, lyr)
            Dim aci = ColorToAci(col) : If aci <> 7 Then WriteGroup(62, CStr(aci))
            WriteGroup(100, "AcDbPolyline") : WriteGroup(90, CStr(lst.Count)) : WriteGroup(70, "0")
            For Each p In lst : WriteGroup(10, FormatDouble(p.X)) : WriteGroup(20, FormatDouble(p.Y)) : Next
            WriteGroup(1001, "MINICAD") : WriteGroup(1000, "SKIP")
        End Sub

        ''' <summary>
        ''' Arco come LWPOLYLINE aperta. Non viene scritta se ha meno di 2 punti.
        ''' </summary>
        Private Sub WriteArcPolyline(lyr As String, col As Color, pts As PointF())
            ' Accepts Nothing. It writes no XDATA, so the result is an ordinary open polyline.
            If pts Is Nothing OrElse pts.Length < 2 Then Return
            WriteGroup(0, "LWPOLYLINE") : WriteGroup(5, Me.NextHandle()) : WriteGroup(330, Me._currentOwner)
            WriteGroup(100, "AcDbEntity") : WriteGroup(8, lyr)
            Dim aci As Integer = DxfWriter.ColorToAci(col) : If aci <> 7 Then WriteGroup(62, CStr(aci))
            WriteGroup(100, "AcDbPolyline") : WriteGroup(90, CStr(pts.Length)) : WriteGroup(70, "0")
            For Each p In pts : WriteGroup(10, FormatDouble(p.X)) : WriteGroup(20, FormatDouble(p.Y)) : Next
        End Sub

        ''' <summary>
        ''' Esporta un WIRE3D: ogni spigolo diventa una LINE 3D.
        ''' </summary>
        Private Sub WriteWire3DEntity(e As Wire3DEntity)
            ' Each edge becomes one LINE with a fresh handle. An empty Edges collection writes
            ' nothing.
            For Each edge In e.Edges
                Write3DLine(e.Layer, e.EntityColor, edge.X1, edge.Y1, edge.Z1, edge.X2, edge.Y2, edge.Z2)
            Next
        End Sub

        ' ═══════════════════════════════════════════════════════════════
        '  OBJECTS
        ' ═══════════════════════════════════════════════════════════════

        ''' <summary>
        ''' Sezione OBJECTS minima per AC1015/AC1032.
        '''
        ''' In DXF 2000+ la sezione OBJECTS contiene la "root dictionary".
        '''
        ''' Contenuto:
        '''   - Root DICTIONARY con le voci ACAD_GROUP e ACAD_PLOTSTYLENAME
        '''   - Dictionary ACAD_GROUP vuoto
        '''   - Dictionary PLOTSTYLENAME con la voce "Normal"
        '''   - PLACEHOLDER per il plot style "Normal"
        ''' </summary>
        Private Sub WriteObjects()
            ' These two handles are taken only now, after every entity, so they come out higher
            ' than any entity handle. The plot style handles used below were reserved at the start
            ' of WriteFile.
            Dim rootHandle As String = Me.NextHandle()
            Dim dictHandle As String = Me.NextHandle()

            WriteGroup(0, "SECTION")
            WriteGroup(2, "OBJECTS")

            ' ROOT dictionary
            WriteGroup(0, "DICTIONARY")
            WriteGroup(5, rootHandle)
            ' The root dictionary has owner 0. Each entry pairs a name in group 3 with the handle
            ' of its target in group 350.
            WriteGroup(330, "0")
            WriteGroup(100, "AcDbDictionary")
            WriteGroup(281, "1")
            WriteGroup(3, "ACAD_GROUP")
            WriteGroup(350, dictHandle)
            ' Entry ACAD_PLOTSTYLENAME -> PLOTSTYLENAME dictionary.
            WriteGroup(3, "ACAD_PLOTSTYLENAME")
            WriteGroup(350, Me._plotStyleDictHandle)

            ' ACAD_GROUP dictionary (vuoto)
            WriteGroup(0, "DICTIONARY")
            WriteGroup(5, dictHandle)
            WriteGroup(330, rootHandle)
            WriteGroup(100, "AcDbDictionary")
            WriteGroup(281, "1")

            ' Dictionary PLOTSTYLENAME con la sola voce "Normal", che è anche il default.
            ' I layer referenziano il placeholder con il tag 390.
            WriteGroup(0, "ACDBDICTIONARYWDFLT")
            ' The dictionary's own handle is the one the root's ACAD_PLOTSTYLENAME entry points
            ' at.
            WriteGroup(5, Me._plotStyleDictHandle)
            WriteGroup(330, rootHandle)
            WriteGroup(100, "AcDbDictionary")
            WriteGroup(281, "1")
            WriteGroup(3, "Normal")
            WriteGroup(350, Me._plotStylePlaceholderHandle)
            WriteGroup(100, "AcDbDictionaryWithDefault")
            ' Group 340 names the placeholder as the default as well, so "Normal" is both the only
            ' entry and the fallback.
            WriteGroup(340, Me._plotStylePlaceholderHandle)

            ' PLACEHOLDER per il plot style "Normal".
            WriteGroup(0, "ACDBPLACEHOLDER")
            WriteGroup(5, Me._plotStylePlaceholderHandle)
            ' The placeholder is owned by the plot style dictionary, and its handle is the one
            ' every LAYER record names in group 390.
            WriteGroup(330, Me._plotStyleDictHandle)

            WriteGroup(0, "ENDSEC")
        End Sub

        Private Sub WriteEof()
            ' EOF is the final group, written after the OBJECTS section is closed.
            WriteGroup(0, "EOF")
        End Sub

        ' ═══════════════════════════════════════════════════════════════
        '  HELPER
        ' ═══════════════════════════════════════════════════════════════

        Private Sub WriteGroup(code As Integer, value As String)
            ' The code is right-aligned in three characters: 0 becomes "  0", 70 becomes " 70" and
            ' 330 is unchanged. PadLeft never truncates, so 1001 stays four characters. The value
            ' follows verbatim on its own line.
            _writer.WriteLine(code.ToString().PadLeft(3))
            _writer.WriteLine(value)
        End Sub

        Private Sub WriteCoord(baseCode As Integer, x As Double, y As Double, z As Double)
            ' The Y and Z codes sit 10 and 20 above the base: 10 gives 10, 20 and 30, and 11 gives
            ' 11, 21 and 31.
            WriteGroup(baseCode, FormatDouble(x))
            WriteGroup(baseCode + 10, FormatDouble(y))
            WriteGroup(baseCode + 20, FormatDouble(z))
        End Sub

        Private Shared Function FormatDouble(d As Double) As String
            ' G10 with the invariant culture always uses a dot and keeps at most ten significant
            ' digits, dropping trailing zeros. For example, 2.5 gives "2.5", 1/3 gives
            ' "0.3333333333" and 1e12 gives "1E+12".
            Return d.ToString("G10", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Conversione Color -> AutoCAD Color Index (ACI).
        ''' 1=Red, 2=Yellow, 3=Green, 4=Cyan, 5=Blue, 6=Magenta, 7=White/Black, 30=Orange.
        ''' Gli altri colori vengono esportati come 7.
        ''' </summary>
        Public Shared Function ColorToAci(c As Color) As Integer
            ' Mapping ACI esatto per i 7 colori standard
            If c = Color.Red OrElse c = Color.FromArgb(255, 0, 0) Then Return 1
            ' Equality on System.Drawing colors also compares whether a color is a named known
            ' color, so Color.Red and FromArgb(255,0,0) are unequal values. That is why each check
            ' tests both forms. A red with alpha below 255 matches neither and falls through to 7.
            If c = Color.Yellow OrElse c = Color.FromArgb(255, 255, 0) Then Return 2
            If c = Color.Lime OrElse c = Color.FromArgb(0, 255, 0) Then Return 3
            If c = Color.Cyan OrElse c = Color.FromArgb(0, 255, 255) Then Return 4
            If c = Color.Blue OrElse c = Color.FromArgb(0, 0, 255) Then Return 5
            If c = Color.Magenta OrElse c = Color.FromArgb(255, 0, 255) Then Return 6
            ' White returns 7, the same as the fallback below. Only the named Color.Orange maps to
            ' 30, so an orange built with FromArgb also ends up as 7.
            If c = Color.White OrElse c = Color.FromArgb(255, 255, 255) Then Return 7

            ' Arancio standard AutoCAD 30
            If c = Color.Orange Then Return 30

            ' Default: bianco/nero (ACI 7)
            Return 7
        End Function

    End Class
End Namespace
