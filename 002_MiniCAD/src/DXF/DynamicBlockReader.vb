' Scans a DXF file for dynamic-block data and turns the proxy objects that describe block
' parameters and actions into DynamicBlockState entries keyed by block name. Read first runs a
' chunked byte search for the marker, then loads every line, groups the kept record types with
' ParseRecords, indexes them by handle, and resolves each proxy object's class name and owning
' block record. The binary payloads under codes 310 and 311 are rebuilt by GetBits and consumed in
' step by two DwgBitReader instances, one for data and one for strings, so every decoder must read
' fields in exactly the stored order. A failing record is logged as unsupported, while any other
' exception ends the scan with the blocks gathered so far.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.IO
Imports System.Text
Imports MiniCAD.Entities

Namespace MiniCAD.DXF

    ''' <summary>
    ''' Lettore best-effort dei blocchi dinamici proprietari (ACAD_ENHANCEDBLOCK). I blocchi
    ''' dinamici — parametri, azioni e geometria — sono salvati da AutoCAD/ODA in oggetti
    ''' <c>ACAD_PROXY_OBJECT</c>, privi di mappatura DXF ufficiale; questa classe ne decodifica
    ''' i campi riusando la scansione DWG (<see cref="DwgBitReader"/>). In caso di struttura
    ''' imprevista salta il singolo record o restituisce cio' che riesce a recuperare, senza
    ''' far fallire l'importazione.
    ''' </summary>
    Public NotInheritable Class DynamicBlockReader

        ''' <summary>
        ''' Private constructor: the class exposes only shared members and is never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ' --- Record DXF raw ----------------------------------------------------

        Private Class DxfRecord
            ''' <summary>
            ''' Text of the group-0 line that opened the record, for example "CLASS" or
            ''' "ACAD_PROXY_OBJECT".
            ''' </summary>
            Public Type As String
            ''' <summary>
            ''' Every code/value pair after the opening line, kept in file order so repeated codes
            ''' (310, 330) can be collected in sequence.
            ''' </summary>
            Public Pairs As New List(Of KeyValuePair(Of Integer, String))
            ''' <summary>
            ''' First handle seen under code 5 or 105, or empty when the record has none.
            ''' </summary>
            Public Handle As String = ""
            ''' <summary>
            ''' First 330 owner found outside 102 groups and before the AcDbProxyObject marker;
            ''' empty means the owner chain stops here.
            ''' </summary>
            Public Owner As String = ""

            ''' <summary>
            ''' Linear search that returns the first value stored under the code, or Nothing when
            ''' the code is absent.
            ''' </summary>
            Public Function FirstValue(ByVal code As Integer) As String
                For Each p In Pairs
                    If p.Key = code Then Return p.Value
                Next
                Return Nothing
            End Function
        End Class

        ''' <summary>
        ''' Only these record types are stored; pairs of any other record are discarded by
        ''' ParseRecords, which keeps memory down.
        ''' </summary>
        Private Shared ReadOnly KeptRecordTypes As New HashSet(Of String)(StringComparer.Ordinal) From {
            "CLASS", "BLOCK_RECORD", "DICTIONARY", "ACDBDICTIONARYWDFLT", "ACAD_PROXY_OBJECT"}

        ' Sequenza di byte che identifica la presenza di blocchi dinamici. Il pre-scan cerca
        ' direttamente questa sequenza prima di leggere il DXF intero.
        Private Shared ReadOnly EnhancedBlockMarker As Byte() =
            System.Text.Encoding.ASCII.GetBytes("ACAD_ENHANCEDBLOCK")

        ''' <summary>
        ''' Ritorna True se il file contiene la sequenza "ACAD_ENHANCEDBLOCK". Il file e' letto a
        ''' blocchi di dimensione fissa, cosi' la RAM resta costante.
        ''' </summary>
        Private Shared Function ContainsEnhancedBlock(ByVal dxfPath As String) As Boolean
            ' With a marker length of 18, the buffer holds 1 MiB plus 18 bytes, so a full chunk
            ' can sit after the carried-over tail.
            Dim patern As Byte() = EnhancedBlockMarker
            Const maxPatern As Integer = 1024 * 1024
            Dim buf(maxPatern + patern.Length - 1) As Byte

            ' The stream is opened with shared read access and a 64 KiB internal buffer.
            Using fs As New FileStream(dxfPath, FileMode.Open, FileAccess.Read, FileShare.Read, 65536)
                ' Number of bytes kept at the start of buf from the previous chunk.
                Dim carry As Integer = 0
                Do
                    ' New data is appended after the carried bytes, so a marker split across two
                    ' reads is still seen whole.
                    Dim n As Integer = fs.Read(buf, carry, buf.Length - carry)
                    If n <= 0 Then Exit Do
                    Dim filled As Integer = carry + n

                    ' Last start position where a full marker still fits; if fewer bytes than the
                    ' marker are filled, limit is negative and the search is skipped.
                    Dim limit As Integer = filled - patern.Length
                    Dim p As Integer = 0
                    Do While p <= limit
                        ' Jumps to the next occurrence of the marker's first byte within positions
                        ' p..limit, then compares the remaining bytes one by one.
                        p = Array.IndexOf(buf, patern(0), p, limit - p + 1)
                        If p < 0 Then Exit Do
                        Dim j As Integer = 1
                        Do While j < patern.Length AndAlso buf(p + j) = patern(j)
                            j += 1
                        Loop
                        If j = patern.Length Then Return True
                        p += 1
                    Loop

                    ' Keeps the last 17 bytes (marker length minus one), or fewer when little was
                    ' read, since a complete match there would already have been found.
                    carry = Math.Min(patern.Length - 1, filled)
                    Buffer.BlockCopy(buf, filled - carry, buf, 0, carry)
                Loop
            End Using
            ' Reached only when the whole file has been read without a match.
            Return False
        End Function

        ' --- Lettore ------------------------------------------------------------

        ''' <summary>
        ''' Ritorna i blocchi dinamici riconosciuti contenuti nel DXF, indicizzati per nome blocco.
        ''' </summary>
        Public Shared Function Read(ByVal dxfPath As String) As Dictionary(Of String, DynamicBlockState)
            ' Keys compare case-insensitively, so block names differing only in case share one
            ' state.
            Dim blocks As New Dictionary(Of String, DynamicBlockState)(StringComparer.OrdinalIgnoreCase)
            Try
                'Se il file non contiene blocchi dinamici esce subito senza leggerlo per intero
                If Not ContainsEnhancedBlock(dxfPath) Then Return blocks

                ' Encoding.Default decides how non-ASCII bytes become text; the whole file is held
                ' in memory as lines here.
                Dim records As List(Of DxfRecord) = ParseRecords(File.ReadAllLines(dxfPath, System.Text.Encoding.Default))
                ' The marker can appear without any proxy objects, in which case an empty result
                ' is returned.
                If Not records.Any(Function(r) r.Type = "ACAD_PROXY_OBJECT") Then Return blocks

                ' Class names are kept in file order; a CLASS without code 1 becomes "" so later
                ' positions stay aligned for ClassNameOf.
                Dim classNames = records _
                    .Where(Function(r) r.Type = "CLASS") _
                    .Select(Function(r) If(r.FirstValue(1), "")).ToList()

                ' When a handle repeats, the first record with it wins.
                Dim byHandle As New Dictionary(Of String, DxfRecord)(StringComparer.OrdinalIgnoreCase)
                For Each d In records
                    If d.Handle <> "" AndAlso Not byHandle.ContainsKey(d.Handle) Then byHandle(d.Handle) = d
                Next

                For Each r In records
                    If r.Type <> "ACAD_PROXY_OBJECT" Then Continue For
                    Dim className As String = ClassNameOf(r, classNames)
                    ' Only class names starting with BLOCK and ending with PARAMETER or ACTION go
                    ' on, excluding the evaluation graph.
                    If className = "ACAD_EVALUATION_GRAPH" OrElse Not className.StartsWith("BLOCK", StringComparison.Ordinal) Then Continue For
                    If Not (className.EndsWith("PARAMETER", StringComparison.Ordinal) OrElse
                            className.EndsWith("ACTION", StringComparison.Ordinal)) Then Continue For

                    ' Proxy objects whose owner chain does not reach a block record are skipped.
                    Dim owner As String = FindOwningBlock(r, byHandle)
                    If owner Is Nothing Then Continue For

                    Dim state As DynamicBlockState = Nothing
                    ' The state is created on first use so a block gets one entry however many
                    ' elements it has.
                    If Not blocks.TryGetValue(owner, state) Then
                        state = New DynamicBlockState()
                        blocks(owner) = state
                    End If

                    ' A decode failure affects only this record: it is listed as not decodable and
                    ' the loop continues.
                    Try
                        Select Case className
                            Case "BLOCKLINEARPARAMETER"
                                state.Parameters.Add(DecodeLinearParameter(r))
                            Case "BLOCKSTRETCHACTION"
                                state.StretchActions.Add(DecodeStretchAction(r))
                            Case Else
                                ' Unknown classes are recorded by class name plus, when readable,
                                ' the element name from the header.
                                state.Unsupported.Add(className & " " & TryReadElementName(r))
                        End Select
                    Catch
                        state.Unsupported.Add(className & " (non decodificabile)")
                    End Try
                Next
            Catch
            End Try
            ' Holds whatever was collected before any outer exception.
            Return blocks
        End Function

        ''' <summary>Legge le coppie di dati del DXF raggruppandole per record (solo i tipi in KeptRecordTypes).</summary>
        Private Shared Function ParseRecords(ByVal lines As String()) As List(Of DxfRecord)
            ' Lines are taken in pairs (group code, value), matching the DXF text layout.
            Dim result As New List(Of DxfRecord)
            Dim current As DxfRecord = Nothing
            Dim inXdata As Boolean = False
            Dim afterProxy As Boolean = False

            For i As Integer = 0 To lines.Length - 2 Step 2
                Dim code As Integer
                ' A non-numeric code line skips the whole pair; stepping by two keeps the
                ' code/value alignment.
                If Not Integer.TryParse(lines(i).Trim(), code) Then Continue For
                Dim value As String = lines(i + 1).Trim()

                ' Group code 0 starts a new record and resets both flags, whether or not the
                ' record type is kept.
                If code = 0 Then
                    If KeptRecordTypes.Contains(value) Then
                        current = New DxfRecord() With {.Type = value}
                        result.Add(current)
                    Else
                        current = Nothing
                    End If
                    inXdata = False
                    afterProxy = False
                ElseIf current IsNot Nothing Then
                    current.Pairs.Add(New KeyValuePair(Of Integer, String)(code, value))
                    Select Case code
                        Case 5, 105
                            If current.Handle = "" Then current.Handle = value
                        Case 102
                            ' An opening 102 value such as "{ACAD_REACTORS" sets the flag; the
                            ' closing "}" clears it, so 330 reactors inside the group are not
                            ' taken as owner.
                            inXdata = value.StartsWith("{", StringComparison.Ordinal)
                        Case 100
                            ' Past the AcDbProxyObject subclass marker, 330 values are references
                            ' inside the proxy data, read later by GetReferencedHandles.
                            If value = "AcDbProxyObject" Then afterProxy = True
                        Case 330
                            If current.Owner = "" AndAlso Not inXdata AndAlso Not afterProxy Then current.Owner = value
                    End Select
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' Proxy class ids under code 91 start at 500 and index the CLASS list in order: 502 maps
        ''' to the third CLASS record; out-of-range or unparsable ids give "".
        ''' </summary>
        Private Shared Function ClassNameOf(ByVal r As DxfRecord, ByVal classNames As List(Of String)) As String
            Dim cid As Integer
            If Not Integer.TryParse(r.FirstValue(91), cid) Then Return ""
            Dim idx As Integer = cid - 500
            If idx < 0 OrElse idx >= classNames.Count Then Return ""
            Return classNames(idx)
        End Function

        ''' <summary>Risale la catena del proprietario (330) fino al BLOCK_RECORD che detiene l'elemento.</summary>
        Private Shared Function FindOwningBlock(ByVal r As DxfRecord, ByVal byHandle As Dictionary(Of String, DxfRecord)) As String
            ' Follows owner handles up to nine steps (depth 0 to 8) and returns the name under
            ' code 2 of the first BLOCK_RECORD reached, or Nothing if the chain breaks or is
            ' longer.
            Dim cur As DxfRecord = r
            For depth As Integer = 0 To 8
                Dim owner As DxfRecord = Nothing
                If cur.Owner = "" OrElse Not byHandle.TryGetValue(cur.Owner, owner) Then Return Nothing
                If owner.Type = "BLOCK_RECORD" Then Return owner.FirstValue(2)
                cur = owner
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Concatenates every hex chunk stored under the code and converts each two-character pair
        ''' to a byte; "0A1F" becomes two bytes 10 and 31, and an odd trailing character is left
        ''' out.
        ''' </summary>
        Private Shared Function GetBits(ByVal r As DxfRecord, ByVal code As Integer) As Byte()
            Dim sb As New StringBuilder()
            For Each p In r.Pairs
                If p.Key = code Then sb.Append(p.Value)
            Next
            Dim hex As String = sb.ToString()
            Dim data(hex.Length \ 2 - 1) As Byte
            For i As Integer = 0 To data.Length - 1
                data(i) = Byte.Parse(hex.Substring(i * 2, 2), NumberStyles.HexNumber, CultureInfo.InvariantCulture)
            Next
            Return data
        End Function

        ''' <summary>
        ''' Returns the 330 values after the AcDbProxyObject marker in file order;
        ''' DecodeStretchAction indexes into this list by position.
        ''' </summary>
        Private Shared Function GetReferencedHandles(ByVal r As DxfRecord) As List(Of String)
            Dim [handles] As New List(Of String)()
            Dim afterProxy As Boolean = False
            For Each p In r.Pairs
                If p.Key = 100 AndAlso p.Value = "AcDbProxyObject" Then
                    afterProxy = True
                ElseIf afterProxy AndAlso p.Key = 330 Then
                    [handles].Add(p.Value)
                End If
            Next
            Return [handles]
        End Function

        ''' <summary>Legge l'intestazione comune a tutte le classi dinamiche; restituisce l'id del nodo e il nome.</summary>
        Private Shared Function ReadElementHeader(ByVal d As DwgBitReader, ByVal s As DwgBitReader, ByRef name As String) As Integer
            ' Header fields not needed by the callers are read and dropped only to advance both
            ' readers by the right amount.
            d.ReadBL() : d.ReadBL() : d.ReadBL()
            ' The value read here selects which type of field follows, and only the matching field
            ' is consumed; other values read nothing further.
            Select Case d.ReadBS()
                Case 40 : d.ReadBD()
                Case 10, 11 : d.ReadRD() : d.ReadRD()
                Case 1 : s.ReadTU()
                Case 90 : d.ReadBL()
                Case 70 : d.ReadBS()
            End Select
            Dim nodeId As Integer = d.ReadBL()
            name = s.ReadTU()
            ' The three trailing values are consumed so callers start at the class-specific data.
            d.ReadBL() : d.ReadBL() : d.ReadBL()
            Return nodeId
        End Function

        ''' <summary>
        ''' Used for unsupported classes; any read error yields an empty name rather than an
        ''' exception.
        ''' </summary>
        Private Shared Function TryReadElementName(ByVal r As DxfRecord) As String
            Try
                Dim name As String = ""
                ReadElementHeader(New DwgBitReader(GetBits(r, 310)), New DwgBitReader(GetBits(r, 311)), name)
                Return name
            Catch
                Return ""
            End Try
        End Function

        Private Shared Function DecodeLinearParameter(ByVal r As DxfRecord) As DynLinearParameter
            Dim d As New DwgBitReader(GetBits(r, 310))
            Dim s As New DwgBitReader(GetBits(r, 311))
            Dim p As New DynLinearParameter()
            Dim nm As String = ""
            p.NodeId = ReadElementHeader(d, s, nm)
            p.Label = nm

            ' Fields are read in the stored order: two bits, base point, end point, with each
            ' third coordinate read and discarded.
            d.ReadBit() : d.ReadBit()
            p.BaseX = d.ReadBD() : p.BaseY = d.ReadBD() : d.ReadBD()
            p.EndX = d.ReadBD() : p.EndY = d.ReadBD() : d.ReadBD()

            ' Four counted groups of id/string pairs are skipped by reading each entry from both
            ' readers.
            For group As Integer = 0 To 3
                Dim cnt As Integer = d.ReadBL()
                For j As Integer = 1 To cnt
                    d.ReadBL() : s.ReadTU()
                Next
            Next
            For i As Integer = 0 To 3
                d.ReadBL()
            Next
            p.BaseLocation = d.ReadBS()

            p.Name = s.ReadTU()
            p.Description = s.ReadTU()

            ' Reads the minimum, maximum and increment after skipping one double and one long.
            d.ReadBD() : d.ReadBL()
            p.Minimum = d.ReadBD() : p.Maximum = d.ReadBD() : p.Increment = d.ReadBD()

            ' The short read first is the count of values in the list.
            Dim nV As Integer = d.ReadBS()
            For i As Integer = 1 To nV
                p.ValueList.Add(d.ReadBD())
            Next

            ' Falls back to the header name when the stored parameter name is blank.
            If String.IsNullOrWhiteSpace(p.Name) Then p.Name = p.Label
            p.DefaultValue = p.Value
            Return p
        End Function

        Private Shared Function DecodeStretchAction(ByVal r As DxfRecord) As DynStretchAction
            Dim d As New DwgBitReader(GetBits(r, 310))
            Dim s As New DwgBitReader(GetBits(r, 311))
            Dim a As New DynStretchAction()
            Dim nm As String = ""
            ReadElementHeader(d, s, nm)
            a.Name = nm

            d.ReadBD() : d.ReadBD() : d.ReadBD()
            ' Position in the referenced-handle list where the geometry handles begin.
            Dim nDragStart As Integer = d.ReadBL()
            ' In a VB For loop the upper bound is evaluated once, so the count is read before the
            ' elements it governs.
            For i As Integer = 1 To d.ReadBL()
                d.ReadBL()
            Next
            ' Two connection entries follow; the id of the first is the parameter node the action
            ' is linked to.
            For j As Integer = 0 To 1
                Dim id As Integer = d.ReadBL()
                Dim nm2 As String = s.ReadTU()
                If j = 0 Then a.ParamNodeId = id
                If Not String.IsNullOrEmpty(nm2) Then a.ConnNames.Add(nm2)
            Next
            ' Each frame entry adds two raw doubles, an x then a y.
            For i As Integer = 1 To d.ReadBL()
                a.FramePoints.Add(d.ReadRD())
                a.FramePoints.Add(d.ReadRD())
            Next

            Dim refHandles As List(Of String) = GetReferencedHandles(r)
            Dim ngeom As Integer = d.ReadBL()
            For g As Integer = 0 To ngeom - 1
                Dim t As New DynStretchTarget()
                ' Target g uses the handle at nDragStart + g: with nDragStart 2, the first target
                ' gets the third referenced handle; if the list is shorter, the handle stays
                ' unset.
                Dim hi As Integer = nDragStart + g
                If hi < refHandles.Count Then t.Handle = refHandles(hi)
                For k As Integer = 1 To d.ReadBS()
                    t.Indexes.Add(d.ReadBL())
                Next
                a.Targets.Add(t)
            Next

            ' Trailing groups of ids are read only to advance the reader.
            For v As Integer = 1 To d.ReadBL()
                d.ReadBL()
                For w As Integer = 1 To d.ReadBS()
                    d.ReadBL()
                Next
            Next

            ' The last two doubles are optional: if the data ends early the multiplier falls back
            ' to 1.0.
            Try
                a.DistanceMultiplier = d.ReadBD()
                a.AngleOffset = d.ReadBD()
            Catch
                a.DistanceMultiplier = 1.0
            End Try
            ' A multiplier of zero, or within 1e-9 of it, is replaced by 1.0.
            If Math.Abs(a.DistanceMultiplier) < 0.000000001 Then a.DistanceMultiplier = 1.0
            Return a
        End Function

    End Class


    ''' <summary>
    ''' Lettore dei bit grezzi codificati nel formato DWG.
    ''' </summary>
    Friend Class DwgBitReader
        ''' <summary>
        ''' Decoded payload; a Nothing input becomes an empty array so every read throws
        ''' EndOfStreamException instead of a null error.
        ''' </summary>
        Private ReadOnly _b As Byte()
        ''' <summary>
        ''' Current position counted in bits, not bytes.
        ''' </summary>
        Private _pos As Integer

        Public Sub New(ByVal data As Byte())
            _b = If(data, New Byte(-1) {})
        End Sub

        ''' <summary>
        ''' Bits are read most significant first: at _pos 10 the byte is index 1 and the shift is 7
        ''' - 2 = 5.
        ''' </summary>
        Public Function ReadBit() As Integer
            If (_pos >> 3) >= _b.Length Then Throw New EndOfStreamException()
            Dim v As Integer = (CInt(_b(_pos >> 3)) >> (7 - (_pos And 7))) And 1
            _pos += 1
            Return v
        End Function

        ''' <summary>
        ''' Builds an integer from n bits, earlier bits ending up in higher positions.
        ''' </summary>
        Private Function ReadBits(ByVal n As Integer) As Integer
            Dim v As Integer = 0
            For i As Integer = 1 To n
                v = (v << 1) Or ReadBit()
            Next
            Return v
        End Function

        Public Function ReadByte() As Byte
            Return CByte(ReadBits(8))
        End Function

        ''' <summary>
        ''' Reads whole bytes one bit at a time, so it also works when the position is not byte
        ''' aligned.
        ''' </summary>
        Private Function ReadRaw(ByVal n As Integer) As Byte()
            Dim r(n - 1) As Byte
            For i As Integer = 0 To n - 1
                r(i) = ReadByte()
            Next
            Return r
        End Function

        ''' <summary>
        ''' A two-bit prefix picks the form: 0 reads a 16-bit value, 1 a single unsigned byte, 2
        ''' means 0, 3 means 256.
        ''' </summary>
        Public Function ReadBS() As Integer
            Select Case ReadBits(2)
                Case 0 : Return BitConverter.ToInt16(ReadRaw(2), 0)
                Case 1 : Return CInt(ReadByte())
                Case 2 : Return 0
                Case Else : Return 256
            End Select
        End Function

        ''' <summary>
        ''' Same prefix scheme with a 32-bit full form; prefix 3 has no meaning here and raises
        ''' InvalidDataException.
        ''' </summary>
        Public Function ReadBL() As Integer
            Select Case ReadBits(2)
                Case 0 : Return BitConverter.ToInt32(ReadRaw(4), 0)
                Case 1 : Return CInt(ReadByte())
                Case 2 : Return 0
                Case Else : Throw New InvalidDataException("BL non valido")
            End Select
        End Function

        ''' <summary>
        ''' Prefix 0 reads a full 8-byte double, 1 and 2 stand for 1.0 and 0.0 with no further data,
        ''' 3 is rejected.
        ''' </summary>
        Public Function ReadBD() As Double
            Select Case ReadBits(2)
                Case 0 : Return BitConverter.ToDouble(ReadRaw(8), 0)
                Case 1 : Return 1.0
                Case 2 : Return 0.0
                Case Else : Throw New InvalidDataException("BD non valido")
            End Select
        End Function

        ''' <summary>
        ''' Always reads eight raw bytes without a prefix.
        ''' </summary>
        Public Function ReadRD() As Double
            Return BitConverter.ToDouble(ReadRaw(8), 0)
        End Function

        ''' <summary>
        ''' The length read first counts UTF-16 characters, so n characters take 2n bytes; trailing
        ''' null characters are removed and a zero or negative length gives "".
        ''' </summary>
        Public Function ReadTU() As String
            Dim n As Integer = ReadBS()
            If n <= 0 Then Return ""
            Return System.Text.Encoding.Unicode.GetString(ReadRaw(n * 2)).TrimEnd(ChrW(0))
        End Function
    End Class

End Namespace
