' Imports geometry from the clipboard into a drawing and copies entities out as DXF text.
' PasteFromClipboard tries DXF text first, then an enhanced metafile read through Win32 calls; if
' both yield nothing, it lists the clipboard formats in LastMessage. EmfGeometryExtractor plays
' the metafile record by record. It tracks a current point, an open path and the window extent. It
' turns lines, polylines, Béziers, ellipses, rectangles and arcs into entities, then moves them
' all so their smallest Left and Top land at zero. Copying writes a temporary DXF file, reads it
' back as text and puts that text on the clipboard.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Text
Imports MiniCAD.Drawing
Imports MiniCAD.Entities

Namespace MiniCAD.DXF

    ''' <summary>
    ''' Legge geometria da clipboard AutoCAD (EMF / testo DXF) e la inserisce nel documento.
    ''' </summary>
    Public Class AutoCADClipboardImporter

#Region "Win32 clipboard API"

        ''' <summary>
        ''' Standard Win32 clipboard format identifier for an enhanced metafile; TryPasteEmfWin32
        ''' checks, reads and copies data under this identifier only.
        ''' </summary>
        Private Const CF_ENHMETAFILE As UInteger = 14

        ''' <summary>
        ''' Passing IntPtr.Zero as the owner window opens the clipboard for the current task; every
        ''' successful open must be paired with CloseClipboard or other programs cannot use the
        ''' clipboard.
        ''' </summary>
        <DllImport("user32.dll", SetLastError:=True)>
        Private Shared Function OpenClipboard(hWnd As IntPtr) As Boolean
        End Function
        <DllImport("user32.dll", SetLastError:=True)>
        Private Shared Function CloseClipboard() As Boolean
        End Function
        <DllImport("user32.dll")>
        Private Shared Function GetClipboardData(uFormat As UInteger) As IntPtr
        End Function
        <DllImport("user32.dll")>
        Private Shared Function IsClipboardFormatAvailable(format As UInteger) As Boolean
        End Function
        ''' <summary>
        ''' Only works while the clipboard is open: called with 0 it returns the first format, with
        ''' a format it returns the next one, and 0 means the list has ended.
        ''' </summary>
        <DllImport("user32.dll")>
        Private Shared Function EnumClipboardFormats(format As UInteger) As UInteger
        End Function
        <DllImport("user32.dll", CharSet:=CharSet.Unicode)>
        Private Shared Function GetClipboardFormatName(format As UInteger, lpszFormatName As StringBuilder, cchMaxCount As Integer) As Integer
        End Function
        ' ENHMETAFILE GDI — copia indipendente dagli appunti (evita ACCESS_VIOLATION su Metafile.FromHemf)
        <DllImport("gdi32.dll", EntryPoint:="CopyEnhMetaFileW", CharSet:=CharSet.Unicode)>
        Private Shared Function CopyEnhMetaFile(hemfSrc As IntPtr, lpFileName As String) As IntPtr
        End Function
        <DllImport("gdi32.dll")>
        Private Shared Function DeleteEnhMetaFile(hemf As IntPtr) As Boolean
        End Function

#End Region

        ''' <summary>
        ''' LastMessage starts empty and is overwritten by paste attempts, so callers read it after
        ''' PasteFromClipboard to see what happened.
        ''' </summary>
        Public Sub New()
            LastMessage = ""
        End Sub

        Public Property LastMessage As String

        ''' <summary>
        ''' Incolla geometria dagli appunti nel documento.
        ''' </summary>
        Public Function PasteFromClipboard(doc As DrawingDocument) As Integer

            ' Text is tried before the metafile, so when the clipboard holds both DXF text and an
            ' EMF, only the DXF text is imported.
            Dim nDxf = TryPasteDxfText(doc)
            If nDxf > 0 Then Return nDxf

            ' Reached only when no entity came from text; a failure message set here is
            ' overwritten below if the EMF path also returns 0.
            Dim nEmf = TryPasteEmfWin32(doc)
            If nEmf > 0 Then Return nEmf

            ' A return of 0 always leaves a human-readable reason in LastMessage: either the
            ' format list or the "empty or unsupported" text when enumeration found nothing or the
            ' clipboard could not be opened.
            Dim fmts = EnumerateClipboardFormats()
            LastMessage = If(String.IsNullOrEmpty(fmts),
                             "Appunti vuoti o formato non supportato",
                             $"Formato non riconosciuto. Formati presenti: {fmts}")
            Return 0
        End Function

        ''' <summary>
        ''' Copia un gruppo di entità nel clipboard in formato DXF.
        ''' </summary>
        Public Function CopyToClipboard(entities As IEnumerable(Of EntityBase),
                                        srcDoc As DrawingDocument) As Boolean
            ' Any failure in cloning, writing, reading or setting the clipboard is caught and
            ' reported only as False; the source document is never changed.
            Try
                Dim tmpDoc As New DrawingDocument()
                tmpDoc.Units = srcDoc.Units
                For Each e As EntityBase In entities
                    Dim c = e.Clone()
                    ' Clones get an empty Handle so the writer for the temporary document does not
                    ' carry over handles that belong to the source document.
                    c.Handle = ""
                    tmpDoc.AddEntity(c)
                Next

                ' The fixed file name in the temp folder is reused on every copy and deleted after
                ' reading; two copies running at once would share this file.
                Dim tmpPath As String = System.IO.Path.Combine(
                    System.IO.Path.GetTempPath(), "minicad_clip.dxf")
                Dim writer As New DxfWriter()
                writer.WriteFile(tmpPath, tmpDoc)

                Dim dxfText As String = System.IO.File.ReadAllText(tmpPath)

                ' Elimina il file temporaneo dopo la lettura
                System.IO.File.Delete(tmpPath)

                ' The DXF goes on the clipboard as plain text, which is exactly what
                ' TryPasteDxfText accepts when pasting back.
                System.Windows.Forms.Clipboard.SetText(dxfText)
                Return True
            Catch
                Return False
            End Try
        End Function

#Region "DXF incollato come testo"

        ''' <summary>
        ''' Returns the number of entities the DXF reader added to doc, or 0 when the text does not
        ''' look like DXF or reading throws.
        ''' </summary>
        Private Function TryPasteDxfText(doc As DrawingDocument) As Integer
            If Not Clipboard.ContainsText() Then Return 0

            ' Evita GetText(TextDataFormat) (MarshalDirective su EMF); solo tipo stringa
            Dim text As String = Clipboard.GetText()

            ' Semplice controllo: deve iniziare con il codice DXF "0" seguito da "SECTION"
            Dim lines() As String =
                text.Split(New String() {vbCrLf, vbLf, vbCr}, 4, StringSplitOptions.None)
            ' The split is capped at 4 pieces because only the first two lines are checked; text
            ' such as "0\r\nSECTION\r\n..." passes, while a single line or any other first code
            ' returns 0 without parsing.
            If lines.Length < 2 Then Return 0
            ' Trim lets leading and trailing spaces around the group code through, as DXF files
            ' often pad codes.
            If lines(0).Trim() <> "0" Then Return 0
            ' Il testo può contenere SECTION con case diverso o spazi
            If Not lines(1).Trim().Equals("SECTION", StringComparison.OrdinalIgnoreCase) _
                Then Return 0

            ' An exception from the reader yields 0 here; entities already added before the throw
            ' stay in doc and are not counted.
            Try
                ' The count is measured before and after because ReadFromText adds into doc
                ' directly: with 12 entities before and 17 after, 5 is returned.
                Dim countBefore As Integer = doc.Entities.Count
                ' Allow3DEntities is switched on so that pasted DXF may contain 3D entities as
                ' well.
                Dim reader As New DxfReader() With {.Allow3DEntities = True}
                reader.ReadFromText(text, doc)
                Dim added As Integer = doc.Entities.Count - countBefore
                ' IsModified and the message are set only when something was added, so a DXF with
                ' no entities leaves both untouched.
                If added > 0 Then
                    doc.IsModified = True
                    LastMessage = $"Incollati {added} oggetti da DXF testo"
                End If
                Return added
            Catch
                Return 0
            End Try
        End Function

#End Region

#Region "AutoCAD EMF via Win32 ENHMETAFILE"

        ''' <summary>
        ''' Legge EMF da clipboard tramite Win32 api (più affidabile di GetDataObject in .NET).
        ''' AutoCAD espone il formato "Enhanced Metafile" / CF_ENHMETAFILE.
        ''' </summary>
        Private Function TryPasteEmfWin32(doc As DrawingDocument) As Integer
            ' This check does not need the clipboard to be open, so a clipboard without an EMF
            ' exits before any open or close call.
            If Not IsClipboardFormatAvailable(CF_ENHMETAFILE) Then Return 0

            ' opened records whether this method still holds the clipboard, so the Catch block
            ' closes it only when it was not already closed.
            Dim opened As Boolean = False
            Dim emfCopy As IntPtr = IntPtr.Zero
            Try
                opened = OpenClipboard(IntPtr.Zero)
                If Not opened Then
                    LastMessage = "Impossibile aprire gli appunti"
                    Return 0
                End If

                ' The returned handle belongs to the clipboard and is valid only while it stays
                ' open, hence the copy before closing.
                Dim hEmf As IntPtr = GetClipboardData(CF_ENHMETAFILE)
                If hEmf = IntPtr.Zero Then
                    CloseClipboard()
                    LastMessage = "EMF non disponibile (GetClipboardData)"
                    Return 0
                End If

                ' CopyEnhMetaFile restituisce una copia indipendente: non serve Marshal.PtrToStructure
                emfCopy = CopyEnhMetaFile(hEmf, Nothing)
                ' The clipboard is released straight after copying so it is not held while the
                ' metafile is parsed, which can take a while.
                CloseClipboard()
                opened = False

                If emfCopy = IntPtr.Zero Then
                    LastMessage = "CopyEnhMetaFile fallito"
                    Return 0
                End If

                Dim mf As Metafile = Nothing
                Try
                    ' The True argument hands ownership of the copied handle to the Metafile,
                    ' which deletes it on Dispose in the Finally block; emfCopy must not be
                    ' deleted separately.
                    mf = New Metafile(emfCopy, True)
                    Dim extractor As New EmfGeometryExtractor()
                    Dim entities = extractor.Extract(mf)
                    ' The list of record types seen is included so the user can tell which drawing
                    ' records the metafile used when nothing was recognized.
                    If entities.Count = 0 Then
                        LastMessage = $"EMF trovato ma senza geometria riconoscibile. " &
                                      $"Record EMF visti: {extractor.LastRecordTypes}"
                        Return 0
                    End If
                    ' Every imported entity takes the document's current layer and color,
                    ' replacing whatever colors the metafile drew with.
                    For Each ent In entities
                        ent.Layer = doc.CurrentLayer
                        ent.EntityColor = doc.CurrentColor
                        doc.AddEntity(ent)
                    Next
                    ' Unlike the DXF path, IsModified is not set here.
                    LastMessage = $"Incollati {entities.Count} oggetti da AutoCAD EMF"
                    Return entities.Count
                Finally
                    If mf IsNot Nothing Then mf.Dispose()
                End Try

            Catch ex As Exception
                If opened Then CloseClipboard()
                LastMessage = $"Errore EMF: {ex.Message}"
                Return 0
            End Try
        End Function

#End Region

#Region "Enumera formati clipboard"

        ''' <summary>
        ''' Returns the clipboard formats as a comma-separated list, or an empty string when the
        ''' clipboard cannot be opened or holds nothing.
        ''' </summary>
        Private Function EnumerateClipboardFormats() As String
            Dim names As New List(Of String)
            If Not OpenClipboard(IntPtr.Zero) Then Return ""
            Try
                Dim fmt As UInteger = 0UI
                Do
                    fmt = EnumClipboardFormats(fmt)
                    If fmt = 0 Then Exit Do
                    Dim sb As New StringBuilder(256)
                    ' Registered formats have names; predefined ones return 0 here and are named
                    ' from the fixed table below, with unknown ids shown as "#" plus the number.
                    If GetClipboardFormatName(fmt, sb, 256) > 0 Then
                        names.Add(sb.ToString())
                    Else
                        Select Case fmt
                            Case 1 : names.Add("CF_TEXT")
                            Case 2 : names.Add("CF_BITMAP")
                            Case 3 : names.Add("CF_METAFILEPICT")
                            Case 8 : names.Add("CF_DIB")
                            Case 13 : names.Add("CF_UNICODETEXT")
                            Case 14 : names.Add("CF_ENHMETAFILE")
                            Case 15 : names.Add("CF_HDROP")
                            Case Else : names.Add($"#{fmt}")
                        End Select
                    End If
                Loop
            Finally
                ' The clipboard is closed in Finally so an exception while reading names does not
                ' leave it open.
                CloseClipboard()
            End Try
            Return String.Join(", ", names)
        End Function

#End Region

    End Class


    ''' <summary>
    ''' Legge i record EMF/EMF+ in coordinate logiche, le converte in coordinate mondo
    ''' (Y flippata) e normalizza al 0,0.
    ''' </summary>
    Friend Class EmfGeometryExtractor

        ''' <summary>
        ''' Entities collected across all records; Extract returns this same list, so one extractor
        ''' instance should serve one metafile only.
        ''' </summary>
        Private _entities As New List(Of EntityBase)
        ''' <summary>
        ''' Current pen position in raw EMF coordinates, updated by move, line, poly-to and Bézier
        ''' records and used as the start for the next record that continues from it.
        ''' </summary>
        Private _currentX As Double = 0.0
        Private _currentY As Double = 0.0
        ''' <summary>
        ''' True between BeginPath and EndPath; while set, line and polyline points go into the path
        ''' buffers instead of becoming entities.
        ''' </summary>
        Private _inPath As Boolean = False
        ''' <summary>
        ''' _pathSegs holds finished subpaths and _pathCurrent the one being built; FlushPath turns
        ''' each subpath into an open polyline or a line.
        ''' </summary>
        Private _pathSegs As New List(Of List(Of PointF))
        Private _pathCurrent As New List(Of PointF)
        ''' <summary>
        ''' Window height read from SetWindowExtEx as a signed Int32; ToWorld and ParseArc flip Y
        ''' only when this is positive and _transformKnown is set.
        ''' </summary>
        Private _winExtCy As Double = 0.0   ' EMF altezza (positiva = Y-down)
        Private _transformKnown As Boolean = False   ' True solo se abbiamo visto SetWindowExtEx
        ' Record types visti nel file (debug/diagnostica)
        Private _seenTypes As New HashSet(Of Integer)

        ''' <summary>
        ''' Record type numbers in ascending numeric order, such as "1,9,14"; used for the
        ''' diagnostic message when no geometry was found.
        ''' </summary>
        Public ReadOnly Property LastRecordTypes As String
            Get
                Return String.Join(",", _seenTypes.OrderBy(Function(x) x))
            End Get
        End Property

        ''' <summary>
        ''' The 1x1 bitmap exists only to get a Graphics that can enumerate the metafile; nothing is
        ''' kept from the drawing, and each record reaches OnRecord in order.
        ''' </summary>
        Public Function Extract(mf As Metafile) As List(Of EntityBase)
            Dim callback As New Graphics.EnumerateMetafileProc(AddressOf OnRecord)
            Using bmp As New Bitmap(1, 1)
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.EnumerateMetafile(mf, New Point(0, 0), callback)
                End Using
            End Using
            ' Emits a path left open at the end of the stream before normalizing, so geometry from
            ' an unterminated or unstroked path is not lost.
            FlushPath()
            NormalizeEntities()
            Return _entities
        End Function

        ''' <summary>
        ''' Callback for each metafile record; it always returns True, so enumeration never stops
        ''' early, even when a record is ignored.
        ''' </summary>
        Private Function OnRecord(recordType As EmfPlusRecordType,
                                  flags As Integer,
                                  dataSize As Integer,
                                  data As IntPtr,
                                  callbackData As PlayRecordCallback) As Boolean
            Dim t As Integer = CInt(recordType)
            _seenTypes.Add(t)

            ' Records without payload, such as BeginPath, EndPath and CloseFigure, go on with no
            ' bytes; every record that reads bytes checks dataSize first.
            If data = IntPtr.Zero Then dataSize = 0

            ' With dataSize 0 this declares an empty array, which is why the handlers below test
            ' dataSize before reading any offset.
            Dim bytes(dataSize - 1) As Byte
            If dataSize > 0 Then Marshal.Copy(data, bytes, 0, dataSize)

            Select Case t
                Case 9 ' SetWindowExtEx: uint32 cx (4 bytes), uint32 cy (4 bytes)
                    ' The height is the second 4-byte value; once seen, every later point is
                    ' flipped if it is positive, while points converted earlier stay unflipped.
                    If dataSize >= 8 Then
                        _winExtCy = BitConverter.ToInt32(bytes, 4)
                        _transformKnown = True
                    End If
                ' Starting a path discards subpaths that were ended but never stroked or filled.
                Case 59 : _inPath = True : _pathSegs.Clear() : _pathCurrent.Clear() ' BeginPath
                Case 60 ' EndPath
                    ' EndPath only saves the last subpath; entities are produced later by
                    ' StrokePath or FillPath through FlushPath.
                    If _pathCurrent.Count > 0 Then _pathSegs.Add(New List(Of PointF)(_pathCurrent)) : _pathCurrent.Clear()
                    _inPath = False
                ' Stroke and fill are treated the same, so filled paths come in as open outlines.
                Case 64 : FlushPath() ' StrokePath
                Case 62 : FlushPath() ' FillPath
                Case 61 ' CloseFigure
                    If _pathCurrent.Count > 0 Then _pathSegs.Add(New List(Of PointF)(_pathCurrent)) : _pathCurrent.Clear()
                Case 27 ' MoveToEx: int32 x, int32 y
                    If dataSize >= 8 Then
                        _currentX = BitConverter.ToInt32(bytes, 0)
                        _currentY = BitConverter.ToInt32(bytes, 4)
                        ' Inside a path a move closes the current subpath and starts a new one at
                        ' the move point; outside a path it only updates the current position.
                        If _inPath Then
                            If _pathCurrent.Count > 0 Then _pathSegs.Add(New List(Of PointF)(_pathCurrent)) : _pathCurrent.Clear()
                            _pathCurrent.Add(ToWorld(_currentX, _currentY))
                        End If
                    End If
                Case 54 ' LineTo: int32 x, int32 y
                    If dataSize >= 8 Then
                        Dim tx = CDbl(BitConverter.ToInt32(bytes, 0))
                        Dim ty = CDbl(BitConverter.ToInt32(bytes, 4))
                        If _inPath Then
                            ' The first LineTo of a subpath without a preceding move seeds the
                            ' subpath with the current position, so it still has a start point.
                            If _pathCurrent.Count = 0 Then _pathCurrent.Add(ToWorld(_currentX, _currentY))
                            _pathCurrent.Add(ToWorld(tx, ty))
                        Else
                            Dim pS = ToWorld(_currentX, _currentY), pE = ToWorld(tx, ty)
                            ' Outside a path each LineTo becomes a separate LineEntity, skipped
                            ' when both ends fall within 0.0001 of each other.
                            If PointsDiffer(pS, pE) Then _entities.Add(New LineEntity(pS, pE))
                        End If
                        _currentX = tx : _currentY = ty
                    End If
                ' The flags choose between a closed figure, an open polyline and a polyline that
                ' starts at the current position.
                Case 3 : ParsePolyPts32(bytes, dataSize, False, True)
                Case 4 : ParsePolyPts32(bytes, dataSize, False, False)
                Case 6 : ParsePolyPts32(bytes, dataSize, True, False)
                Case 7 : ParsePolyPolyPts32(bytes, dataSize, False)
                Case 8 : ParsePolyPolyPts32(bytes, dataSize, True)
                Case 86 : ParsePolyPts16(bytes, dataSize, False, True)   ' Polygon16
                Case 87 : ParsePolyPts16(bytes, dataSize, False, False)  ' Polyline16
                Case 89 : ParsePolyPts16(bytes, dataSize, True, False)   ' PolylineTo16
                Case 90 : ParsePolyPolyPts16(bytes, dataSize, False)     ' PolyPolyline16
                Case 91 : ParsePolyPolyPts16(bytes, dataSize, True)      ' PolyPolygon16
                ' Béziers are not added to path buffers even inside a path; they become entities
                ' at once, reduced to their end points.
                Case 2 : ParseBezier32(bytes, dataSize, False) ' PolyBezier 32-bit
                Case 5 : ParseBezier32(bytes, dataSize, True) ' PolyBezierTo 32-bit
                Case 85 : ParseBezier16(bytes, dataSize, False) ' PolyBezier 16-bit
                Case 88 : ParseBezier16(bytes, dataSize, True)  ' PolyBezierTo 16-bit
                Case 42 : ParseEllipse(bytes, dataSize)
                Case 43 : ParseRectangle(bytes, dataSize)
                Case 45 : ParseArc(bytes, dataSize)
                Case 55 : ParseArc(bytes, dataSize) ' ArcTo: stesso layout di Arc
            End Select
            Return True
        End Function

        ''' <summary>
        ''' Open points are pushed as a last subpath; then each subpath becomes an open entity and
        ''' path mode ends.
        ''' </summary>
        Private Sub FlushPath()
            If _pathCurrent.Count > 0 Then _pathSegs.Add(New List(Of PointF)(_pathCurrent)) : _pathCurrent.Clear()
            For Each seg In _pathSegs : AddPolyEntity(seg, False) : Next
            _pathSegs.Clear() : _inPath = False
        End Sub

        ''' <summary>
        ''' Reads a count at offset 16 and 8-byte points from offset 20; for 3 points dataSize must
        ''' be at least 20 + 3 * 8 = 44, or the record is ignored.
        ''' </summary>
        Private Sub ParsePolyPts32(bytes() As Byte, dataSize As Integer, fromCurrent As Boolean, closed As Boolean)
            ' Layout: dstRect(16: int32 x4) + uint32 pts + PointL[pts]
            If dataSize < 24 Then Exit Sub
            Dim pts = BitConverter.ToInt32(bytes, 16)
            If pts < 1 OrElse dataSize < 20 + pts * 8 Then Exit Sub
            Dim poly As New List(Of PointF)
            ' For the continuing form the current position is prepended, so 3 stored points give a
            ' 4-point polyline starting where the pen was.
            If fromCurrent Then poly.Add(ToWorld(_currentX, _currentY))
            For i = 0 To pts - 1
                Dim off = 20 + i * 8
                poly.Add(ToWorld(BitConverter.ToInt32(bytes, off), BitConverter.ToInt32(bytes, off + 4)))
            Next
            ' The last stored point becomes the new current position, ready for a following
            ' continuing record.
            If pts > 0 Then
                Dim lo = 20 + (pts - 1) * 8
                _currentX = BitConverter.ToInt32(bytes, lo) : _currentY = BitConverter.ToInt32(bytes, lo + 4)
            End If
            ' Inside a path the points extend the current subpath and the closed flag is dropped;
            ' outside they form an entity straight away.
            If _inPath Then
                For Each pt In poly : _pathCurrent.Add(pt) : Next
            Else
                AddPolyEntity(poly, closed)
            End If
        End Sub

        ''' <summary>
        ''' Each polygon is read as its own entity; points run on from one polygon to the next,
        ''' tracked by totalSoFar, and the current position is not changed.
        ''' </summary>
        Private Sub ParsePolyPolyPts32(bytes() As Byte, dataSize As Integer, closed As Boolean)
            If dataSize < 24 Then Exit Sub
            ' The polygon count (offset 16) and the total point count (20) come first; each
            ' polygon's point count is read as an Int32 from offset 24 on, and the points follow
            ' the counts. With 2 polygons the points start at 32.
            Dim count = BitConverter.ToInt32(bytes, 16)
            ' Requires the whole count table to fit before any point is read; with 2 polygons
            ' dataSize must be at least 32.
            If count < 1 OrElse dataSize < 24 + count * 4 Then Exit Sub
            Dim ptsBase = 24 + count * 4, totalSoFar = 0
            For i = 0 To count - 1
                Dim ptsInPoly = BitConverter.ToInt32(bytes, 24 + i * 4)
                ' A polygon that claims no points or would read past the data ends the loop;
                ' polygons already read are kept.
                If ptsInPoly < 1 OrElse dataSize < ptsBase + (totalSoFar + ptsInPoly) * 8 Then Exit For
                Dim poly As New List(Of PointF)
                For j = 0 To ptsInPoly - 1
                    ' Worked offsets with counts 3 and 4: ptsBase is 32, the first polygon reads
                    ' 32 to 48 and the second starts at 32 + 3 * 8 = 56.
                    Dim off = ptsBase + (totalSoFar + j) * 8
                    poly.Add(ToWorld(BitConverter.ToInt32(bytes, off), BitConverter.ToInt32(bytes, off + 4)))
                Next
                totalSoFar += ptsInPoly
                AddPolyEntity(poly, closed)
            Next
        End Sub

        ''' <summary>
        ''' Same layout as the 32-bit reader, but each point is two Int16 values in 4 bytes, so 3
        ''' points need dataSize of at least 32.
        ''' </summary>
        Private Sub ParsePolyPts16(bytes() As Byte, dataSize As Integer, fromCurrent As Boolean, closed As Boolean)
            ' Layout: dstRect(16: int32 x4) + uint32 pts + PointS[pts]
            If dataSize < 24 Then Exit Sub
            Dim pts = BitConverter.ToInt32(bytes, 16)
            If pts < 1 OrElse dataSize < 20 + pts * 4 Then Exit Sub
            Dim poly As New List(Of PointF)
            If fromCurrent Then poly.Add(ToWorld(_currentX, _currentY))
            For i = 0 To pts - 1
                Dim off = 20 + i * 4
                poly.Add(ToWorld(CDbl(BitConverter.ToInt16(bytes, off)), CDbl(BitConverter.ToInt16(bytes, off + 2))))
            Next
            If pts > 0 Then
                Dim lo = 20 + (pts - 1) * 4 : _currentX = BitConverter.ToInt16(bytes, lo) : _currentY = BitConverter.ToInt16(bytes, lo + 2)
            End If
            If _inPath Then
                For Each pt In poly : _pathCurrent.Add(pt) : Next
            Else
                AddPolyEntity(poly, closed)
            End If
        End Sub

        ''' <summary>
        ''' Same table layout as the 32-bit poly-poly reader with 4-byte points; 2 polygons of 3 and
        ''' 4 points need 32 + 7 * 4 = 60 bytes.
        ''' </summary>
        Private Sub ParsePolyPolyPts16(bytes() As Byte, dataSize As Integer, closed As Boolean)
            If dataSize < 24 Then Exit Sub
            Dim count = BitConverter.ToInt32(bytes, 16)
            If count < 1 OrElse dataSize < 24 + count * 4 Then Exit Sub
            Dim ptsBase = 24 + count * 4, totalSoFar = 0
            For i = 0 To count - 1
                Dim ptsInPoly = BitConverter.ToInt32(bytes, 24 + i * 4)
                If ptsInPoly < 1 OrElse dataSize < ptsBase + (totalSoFar + ptsInPoly) * 4 Then Exit For
                Dim poly As New List(Of PointF)
                For j = 0 To ptsInPoly - 1
                    Dim off = ptsBase + (totalSoFar + j) * 4
                    poly.Add(ToWorld(CDbl(BitConverter.ToInt16(bytes, off)), CDbl(BitConverter.ToInt16(bytes, off + 2))))
                Next
                totalSoFar += ptsInPoly
                AddPolyEntity(poly, closed)
            Next
        End Sub

        ' Layout (identico al Polyline): dstRect(16), uint32 pts, PointL[]
        Private Sub ParseBezier32(bytes() As Byte, dataSize As Integer, fromCurrent As Boolean)
            ' Reads the control points like a polyline, then keeps only every third point, the
            ' segment end points, and never the curve between them.
            If dataSize < 24 Then Exit Sub
            Dim pts = BitConverter.ToInt32(bytes, 16)
            If pts < 1 OrElse dataSize < 20 + pts * 8 Then Exit Sub
            Dim ctrl As New List(Of PointF)
            If fromCurrent Then ctrl.Add(ToWorld(_currentX, _currentY))
            For i = 0 To pts - 1
                Dim off = 20 + i * 8
                ctrl.Add(ToWorld(BitConverter.ToInt32(bytes, off), BitConverter.ToInt32(bytes, off + 4)))
            Next
            ' The last control point, a curve end, becomes the current position.
            If pts > 0 Then
                Dim lo = 20 + (pts - 1) * 8
                _currentX = BitConverter.ToInt32(bytes, lo) : _currentY = BitConverter.ToInt32(bytes, lo + 4)
            End If
            ' Salta a intervalli di 3: p0, p3, p6 ... (approssimazione endpoint Bezier)
            Dim poly As New List(Of PointF)
            ' With 7 points p0..p6 the result is p0, p3, p6; with the current position prepended
            ' and 3 stored points, it is that position and the last stored point.
            If ctrl.Count > 0 Then poly.Add(ctrl(0))
            For k = 3 To ctrl.Count - 1 Step 3
                poly.Add(ctrl(k))
            Next
            ' The result is always open; a reduction to one point adds nothing and to two points
            ' gives a line.
            AddPolyEntity(poly, False)
        End Sub

        ''' <summary>
        ''' 16-bit variant: same count at offset 16 and the same every-third reduction, with 4-byte
        ''' points from offset 20.
        ''' </summary>
        Private Sub ParseBezier16(bytes() As Byte, dataSize As Integer, fromCurrent As Boolean)
            If dataSize < 24 Then Exit Sub
            Dim pts = BitConverter.ToInt32(bytes, 16)
            If pts < 1 OrElse dataSize < 20 + pts * 4 Then Exit Sub
            Dim ctrl As New List(Of PointF)
            If fromCurrent Then ctrl.Add(ToWorld(_currentX, _currentY))
            For i = 0 To pts - 1
                Dim off = 20 + i * 4
                ctrl.Add(ToWorld(CDbl(BitConverter.ToInt16(bytes, off)), CDbl(BitConverter.ToInt16(bytes, off + 2))))
            Next
            If pts > 0 Then
                Dim lo = 20 + (pts - 1) * 4 : _currentX = BitConverter.ToInt16(bytes, lo) : _currentY = BitConverter.ToInt16(bytes, lo + 2)
            End If
            Dim poly As New List(Of PointF)
            If ctrl.Count > 0 Then poly.Add(ctrl(0))
            For k = 3 To ctrl.Count - 1 Step 3
                poly.Add(ctrl(k))
            Next
            AddPolyEntity(poly, False)
        End Sub

        ''' <summary>
        ''' The four values are read as the box left, top, right, bottom; the ellipse is stored as a
        ''' circle whose radius is the mean of the half-width and half-height.
        ''' </summary>
        Private Sub ParseEllipse(bytes() As Byte, dataSize As Integer)
            If dataSize < 16 Then Exit Sub
            Dim x = CDbl(BitConverter.ToInt32(bytes, 0)), y = CDbl(BitConverter.ToInt32(bytes, 4))
            Dim r = CDbl(BitConverter.ToInt32(bytes, 8)), b = CDbl(BitConverter.ToInt32(bytes, 12))
            ' For a box 0,0,100,60 the center is (50,30), the half-sizes are 50 and 30, and the
            ' circle radius is 40.
            Dim cx = (x + r) / 2.0, cy = (y + b) / 2.0, radiusX = Math.Abs(r - x) / 2.0, radiusY = Math.Abs(b - y) / 2.0
            ' A box that is too thin on either axis is skipped rather than stored as a near-zero
            ' circle.
            If radiusX < 0.0001 OrElse radiusY < 0.0001 Then Exit Sub
            _entities.Add(New CircleEntity(ToWorld(cx, cy), (radiusX + radiusY) / 2.0))
        End Sub

        ''' <summary>
        ''' The box corners go in the order top-left, top-right, bottom-right, bottom-left and form
        ''' a closed 4-point polyline.
        ''' </summary>
        Private Sub ParseRectangle(bytes() As Byte, dataSize As Integer)
            If dataSize < 16 Then Exit Sub
            Dim x = CDbl(BitConverter.ToInt32(bytes, 0)), y = CDbl(BitConverter.ToInt32(bytes, 4))
            Dim r = CDbl(BitConverter.ToInt32(bytes, 8)), b = CDbl(BitConverter.ToInt32(bytes, 12))
            Dim pts As New List(Of PointF) From {ToWorld(x, y), ToWorld(r, y), ToWorld(r, b), ToWorld(x, b)}
            AddPolyEntity(pts, True)
        End Sub

        ''' <summary>
        ''' Needs 32 bytes: the box in the first 16 and then start and end points that only set the
        ''' angles, not the arc's extent; the radius is the mean of the half-sizes, as for ellipses.
        ''' </summary>
        Private Sub ParseArc(bytes() As Byte, dataSize As Integer)
            If dataSize < 32 Then Exit Sub
            Dim left = CDbl(BitConverter.ToInt32(bytes, 0)), top = CDbl(BitConverter.ToInt32(bytes, 4))
            Dim right = CDbl(BitConverter.ToInt32(bytes, 8)), bot = CDbl(BitConverter.ToInt32(bytes, 12))
            Dim cx = (left + right) / 2.0, cy = (top + bot) / 2.0, rx = Math.Abs(right - left) / 2.0, ry = Math.Abs(bot - top) / 2.0
            If rx < 0.0001 OrElse ry < 0.0001 Then Exit Sub
            Dim sxR = CDbl(BitConverter.ToInt32(bytes, 16)), syR = CDbl(BitConverter.ToInt32(bytes, 20))
            Dim exR = CDbl(BitConverter.ToInt32(bytes, 24)), eyR = CDbl(BitConverter.ToInt32(bytes, 28))
            Dim radius = (rx + ry) / 2.0
            ' Angoli con Y invertita solo quando lo sono anche i punti (vedi ToWorld)
            Dim flipY = _transformKnown AndAlso _winExtCy > 0
            Dim startAngle = Math.Atan2(If(flipY, -(syR - cy), syR - cy), sxR - cx) * 180.0 / Math.PI
            Dim endAngle = Math.Atan2(If(flipY, -(eyR - cy), eyR - cy), exR - cx) * 180.0 / Math.PI
            _entities.Add(New ArcEntity(ToWorld(cx, cy), radius, startAngle, endAngle))
        End Sub

        ''' <summary>
        ''' Converte coordinate EMF in coordinate mondo: Y viene invertita solo se
        ''' SetWindowExtEx è stato visto con altezza positiva (Y verso il basso).
        ''' </summary>
        Private Function ToWorld(emfX As Double, emfY As Double) As PointF
            ' EMF Y-down noto, mondo Y-up → flip; altrimenti coordinate lasciate invariate
            Dim shouldFlip = _transformKnown AndAlso _winExtCy > 0
            ' With a window height of 1000 set, (10,20) becomes (10,-20); without SetWindowExtEx,
            ' or with a height of 0 or less, it stays (10,20). Values are narrowed to Single.
            Return New PointF(CSng(emfX), CSng(If(shouldFlip, -emfY, emfY)))
        End Function

        ''' <summary>
        ''' Fewer than two points are dropped; two open points give a line, skipped when they
        ''' coincide; anything else, including a closed two-point figure, becomes a polyline.
        ''' </summary>
        Private Sub AddPolyEntity(pts As List(Of PointF), closed As Boolean)
            If pts.Count < 2 Then Exit Sub
            If pts.Count = 2 AndAlso Not closed Then
                If PointsDiffer(pts(0), pts(1)) Then _entities.Add(New LineEntity(pts(0), pts(1)))
            Else
                _entities.Add(New PolylineEntity(pts, closed))
            End If
        End Sub

        ''' <summary>
        ''' Uses the smallest Left and Top over all bounding boxes and moves every entity by their
        ''' negation; entities without a bounding box are still moved.
        ''' </summary>
        Private Sub NormalizeEntities()
            If _entities.Count = 0 Then Exit Sub
            Dim minX = Double.MaxValue, minY = Double.MaxValue
            For Each ent In _entities
                Dim bb = ent.GetBoundingBox()
                If bb.HasValue Then
                    If bb.Value.Left < minX Then minX = bb.Value.Left
                    If bb.Value.Top < minY Then minY = bb.Value.Top
                End If
            Next
            ' When no entity reports a bounding box, the minima keep their start values and
            ' nothing is moved.
            If minX = Double.MaxValue Then Exit Sub
            For Each ent In _entities : ent.Move(-minX, -minY) : Next
        End Sub

        ''' <summary>
        ''' Coordinates closer than 0.0001 on both axes count as the same point, so zero-length
        ''' lines are not created.
        ''' </summary>
        Private Shared Function PointsDiffer(a As PointF, b As PointF) As Boolean
            Return Math.Abs(a.X - b.X) > 0.0001F OrElse Math.Abs(a.Y - b.Y) > 0.0001F
        End Function

    End Class

End Namespace
