' Rasterises drawing entities into GDI+ bitmaps and writes them out as image files, a one-page PDF
' or a DWG. RenderToBitmap fits a whole entity set into a bitmap with a margin, while
' RenderRegionToBitmap draws one world rectangle of a document and sets shared drawing contexts
' (3D viewport, units, block layers) around the draw loop. The image exporters pick an ImageFormat
' from the file extension and save the rendered bitmap. ExportPdf encodes a render as JPEG and
' WritePdf wraps those bytes in hand-written PDF objects with a matching xref table. ExportDwg
' writes a temporary DXF through DxfWriter and runs the external ODA File Converter on it, copying
' the result to the destination.
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports MiniCAD.Drawing
Imports MiniCAD.Entities

Namespace MiniCAD.DXF

    ''' <summary>
    ''' Shared rendering and export logic.
    ''' </summary>
    Public Class DrawingExporter

        ' --------------------------------------------------------
        '  Rendering
        ' --------------------------------------------------------

        ''' <summary>
        ''' Renders <paramref name="entities"/> to a Bitmap and returns it.
        ''' The caller is responsible for disposing the returned Bitmap.
        ''' </summary>
        ''' <param name="entities">World-space entities to draw.</param>
        ''' <param name="bgColor">Background fill colour.</param>
        ''' <param name="maxPx">
        ''' Longest output dimension in pixels (default 3000). The viewport
        ''' is scaled so that the larger world dimension equals this value.
        ''' </param>
        ''' <param name="marginFrac">
        ''' Border margin as a fraction of the content bounding box (default 0.05).
        ''' </param>
        Public Shared Function RenderToBitmap(entities As IEnumerable(Of EntityBase),
                                               bgColor As Color,
                                               Optional maxPx As Integer = 3000,
                                               Optional marginFrac As Double = 0.05) As Bitmap
            ' Compute bounding box
            Dim minX As Double = Double.MaxValue, minY As Double = Double.MaxValue
            ' Extents start at opposite extremes so the first real box replaces them; if no entity
            ' reports a box, minX stays at Double.MaxValue, which the empty check below tests.
            Dim maxX As Double = Double.MinValue, maxY As Double = Double.MinValue

            For Each ent In entities
                ' Entities with no bounding box leave the extents alone; invisible entities still
                ' widen them even though the draw loop skips them.
                Dim bb = ent.GetBoundingBox()
                If bb.HasValue Then
                    minX = Math.Min(minX, bb.Value.Left)
                    minY = Math.Min(minY, bb.Value.Top)
                    maxX = Math.Max(maxX, bb.Value.Right)
                    maxY = Math.Max(maxY, bb.Value.Bottom)
                End If
            Next

            ' Empty input gets a fixed 200×200 canvas filled with bgColor and nothing drawn.
            If minX = Double.MaxValue Then
                ' Nothing to draw — return a blank 200×200 canvas
                Dim blank = New Bitmap(200, 200)
                Using g = Graphics.FromImage(blank)
                    g.Clear(bgColor)
                End Using
                Return blank
            End If

            ' Clamping to one world unit keeps a single point or a purely horizontal or vertical
            ' line from giving a zero extent and an infinite scale.
            Dim worldW = Math.Max(maxX - minX, 1.0)
            Dim worldH = Math.Max(maxY - minY, 1.0)

            ' Example with a 200×100 world, maxPx 3000 and marginFrac 0.05: scale = min(15, 30) ×
            ' 0.9 = 13.5 px per unit, margin = 10 units, so the image is (220 × 13.5) by (120 ×
            ' 13.5) = 2970 × 1620 px.
            Dim scale = Math.Min(maxPx / worldW, maxPx / worldH) * (1.0 - 2 * marginFrac)
            Dim margin = Math.Max(worldW, worldH) * marginFrac
            Dim imgW = CInt((worldW + 2 * margin) * scale)
            Dim imgH = CInt((worldH + 2 * margin) * scale)
            ' The 100 px floor does not recompute scale, so a tiny drawing keeps its size and only
            ' gains extra canvas.
            imgW = Math.Max(imgW, 100)
            imgH = Math.Max(imgH, 100)

            Dim bmp = New Bitmap(imgW, imgH)
            Using g = Graphics.FromImage(bmp)
                g.Clear(bgColor)
                g.SmoothingMode = SmoothingMode.AntiAlias

                ' The origin is the left margin edge and the highest Y plus margin, matching the
                ' margin added to both sides of imgW and imgH.
                Dim vp As New Viewport() With {
                    .CanvasWidth = imgW, .CanvasHeight = imgH,
                    .Scale = scale,
                    .OriginX = minX - margin,
                    .OriginY = maxY + margin
                }

                ' entities is enumerated a second time here, so it must be a sequence that yields
                ' the same items on every pass.
                For Each ent In entities
                    If ent.IsVisible Then ent.Draw(g, vp)
                Next
            End Using
            Return bmp
        End Function

        ' --------------------------------------------------------
        '  Image export (JPEG / TIFF / BMP auto-inferred)
        ' --------------------------------------------------------

        ''' <summary>
        ''' Saves a rasterised image of the document to <paramref name="destPath"/>.
        ''' The image format is inferred from the file extension (.jpg / .jpeg /
        ''' .tif / .tiff / .bmp, defaulting to .png when unknown).
        ''' </summary>
        Public Shared Sub ExportImage(entities As IEnumerable(Of EntityBase),
                                       destPath As String,
                                       bgColor As Color)
            ' Lower-casing lets ".JPG" match; an empty or unlisted extension falls through to PNG.
            Dim ext = System.IO.Path.GetExtension(destPath).ToLowerInvariant()
            Dim fmt As ImageFormat
            Select Case ext
                Case ".jpg", ".jpeg" : fmt = ImageFormat.Jpeg
                Case ".tif", ".tiff" : fmt = ImageFormat.Tiff
                Case ".bmp" : fmt = ImageFormat.Bmp
                Case Else : fmt = ImageFormat.Png
            End Select
            ' The Using block takes on the disposal that RenderToBitmap leaves to its caller;
            ' default size and margin apply.
            Using bmp = RenderToBitmap(entities, bgColor)
                bmp.Save(destPath, fmt)
            End Using
        End Sub

        ''' <summary>
        ''' 渲染世界坐标矩形 worldRect 到位图（用于"仅选择对象"导出），背景
        ''' bgColor 填充整张位图并以 AA 模式作图。长边按 targetLongSidePx 缩放。
        ''' </summary>
        Public Shared Function RenderRegionToBitmap(document As DrawingDocument,
                                                     viewport3D As Drawing.Viewport3D,
                                                     worldRect As RectangleF,
                                                     bgColor As Color,
                                                     targetLongSidePx As Integer) As Bitmap
            ' A floor of 0.001 keeps a zero-width or zero-height rectangle from dividing by zero
            ' in the scale.
            Dim rw As Double = Math.Max(CDbl(worldRect.Width), 0.001)
            Dim rh As Double = Math.Max(CDbl(worldRect.Height), 0.001)

            ' Example: a 50×20 rectangle at 2000 px gives scale 40 and a 2000×800 bitmap; unlike
            ' RenderToBitmap no margin is added.
            Dim scale As Double = targetLongSidePx / Math.Max(rw, rh)
            Dim imgW = Math.Max(CInt(rw * scale), 1)
            Dim imgH = Math.Max(CInt(rh * scale), 1)

            Dim bmp = New Bitmap(imgW, imgH, PixelFormat.Format32bppArgb)
            Using g = Graphics.FromImage(bmp)
                g.Clear(bgColor)
                g.SmoothingMode = SmoothingMode.AntiAlias
                g.TextRenderingHint = TextRenderingHint.AntiAliasGridFit

                ' OriginY uses worldRect.Bottom, the larger Y of a RectangleF, just as
                ' RenderToBitmap uses the maximum Y as the top.
                Dim vp As New Drawing.Viewport() With {
                    .CanvasWidth = imgW,
                    .CanvasHeight = imgH,
                    .Scale = scale,
                    .OriginX = worldRect.Left,
                    .OriginY = worldRect.Bottom}

                ' These shared contexts must be set before any Draw call reads them; the Finally
                ' block clears the 3D viewport and block layers, while the units context keeps
                ' this document's units after return.
                Drawing.Viewport3DContext.Current = viewport3D
                Drawing.DrawingUnitsContext.Current = document.Units
                BlockDefinition.ActiveLayers = document.Layers
                Try
                    For Each ent In document.Entities
                        Dim lyr As LayerInfo = Nothing
                        ' Only a layer found in the table and marked hidden causes a skip; an
                        ' entity whose layer is missing from the table is still drawn, and
                        ' ent.IsVisible is not consulted here.
                        If document.Layers.TryGetValue(ent.Layer, lyr) AndAlso Not lyr.IsVisible Then Continue For
                        ent.Draw(g, vp)
                    Next
                    ' The shaded 3D pass runs after all 2D drawing and gets the bitmap as well as
                    ' the Graphics; wireframe mode or an inactive 3D view leaves only the 2D
                    ' result.
                    If viewport3D IsNot Nothing AndAlso viewport3D.Is3DViewActive _
                       AndAlso viewport3D.RenderMode <> Drawing.RenderMode3D.Wireframe Then
                        Drawing.Renderer3D.DrawScene(g, bmp, vp, viewport3D, bgColor, document.Entities, document.Layers)
                    End If
                Finally
                    BlockDefinition.ActiveLayers = Nothing
                    Drawing.Viewport3DContext.Current = Nothing
                End Try
            End Using
            Return bmp
        End Function

        ''' <summary>
        ''' 世界坐标矩形 worldRect 渲染到指定格式的文件（仅选择对象导出）。
        ''' </summary>
        Public Shared Sub ExportImageRegion(document As DrawingDocument,
                                             viewport3D As Drawing.Viewport3D,
                                             worldRect As RectangleF,
                                             destPath As String,
                                             bgColor As Color,
                                             targetLongSidePx As Integer)
            ' Same extension-to-format mapping as ExportImage, with PNG as the fallback.
            Dim ext = System.IO.Path.GetExtension(destPath).ToLowerInvariant()
            Dim fmt As ImageFormat
            Select Case ext
                Case ".jpg", ".jpeg" : fmt = ImageFormat.Jpeg
                Case ".tif", ".tiff" : fmt = ImageFormat.Tiff
                Case ".bmp" : fmt = ImageFormat.Bmp
                Case Else : fmt = ImageFormat.Png
            End Select
            ' The region bitmap is disposed once saved, since nothing else holds it.
            Using bmp = RenderRegionToBitmap(document, viewport3D, worldRect, bgColor, targetLongSidePx)
                bmp.Save(destPath, fmt)
            End Using
        End Sub

        ' --------------------------------------------------------
        '  PDF export (via GDI+ image + minimal PDF wrapper)
        ' --------------------------------------------------------

        ''' <summary>
        ''' Exports <paramref name="entities"/> to a PDF at <paramref name="destPath"/>.
        ''' The drawing is rendered to a JPEG bitmap and embedded in a minimal
        ''' single-page PDF sized to the image (longer side at most 842pt).
        ''' </summary>
        Public Shared Sub ExportPdf(entities As IEnumerable(Of EntityBase),
                                     destPath As String)
            ' PDF output always uses a black background and the default 3000 px long side.
            Using bmp = RenderToBitmap(entities, Color.Black)
                Dim jpgBytes As Byte()
                Using ms = New System.IO.MemoryStream()
                    ' JPEG quality 90 is passed to the encoder found by MIME type among the
                    ' installed GDI+ encoders.
                    Dim encParams As New EncoderParameters(1)
                    encParams.Param(0) = New EncoderParameter(Encoder.Quality, 90L)
                    Dim jpgCodec = Array.Find(ImageCodecInfo.GetImageEncoders(),
                        Function(c) c.MimeType = "image/jpeg")
                    bmp.Save(ms, jpgCodec, encParams)
                    jpgBytes = ms.ToArray()
                End Using
                ' The pixel size passed here becomes the image object's Width and Height, so it
                ' must match the encoded JPEG.
                WritePdf(bmp.Width, bmp.Height, jpgBytes, destPath)
            End Using
        End Sub

        Private Shared Sub WritePdf(imgW As Integer, imgH As Integer,
                                     jpgBytes As Byte(),
                                     destPath As String)
            ' Page dimensions (points, 1pt = 1/72 inch): the longer side is
            ' scaled down to at most 842pt (A4 long edge)
            Dim pageW As Double, pageH As Double
            ' Example: a 2970×1620 image gives scaleF ≈ 0.2835 and a page of about 842 × 459.27
            ' pt; images with both sides at or below 842 px keep one point per pixel because of
            ' the Min with 1.0.
            Dim scaleF = Math.Min(1.0, 842.0 / Math.Max(imgW, imgH))
            pageW = imgW * scaleF
            pageH = imgH * scaleF

            ' Object offsets for xref
            Dim offsets As New List(Of Long)

            ' Each offsets.Add records fs.Position before an object header; the xref table lists
            ' them in list order, so the Adds must stay in object-number order 1 to 5.
            Using fs = New System.IO.FileStream(destPath, System.IO.FileMode.Create)
                Using w = New System.IO.BinaryWriter(fs)

                    ' PDF header
                    Ascii(w, "%PDF-1.4" & vbLf)

                    ' Object 1: Catalog
                    offsets.Add(fs.Position)
                    ' The catalog points to object 2 as the page tree, and the trailer names
                    ' object 1 as Root.
                    Ascii(w, "1 0 obj" & vbLf &
                             "<< /Type /Catalog /Pages 2 0 R >>" & vbLf &
                             "endobj" & vbLf)

                    ' Object 2: Pages
                    offsets.Add(fs.Position)
                    Ascii(w, "2 0 obj" & vbLf &
                             "<< /Type /Pages /Kids [3 0 R] /Count 1 >>" & vbLf &
                             "endobj" & vbLf)

                    ' Object 3: Page
                    offsets.Add(fs.Position)
                    ' The page draws content stream 4 and exposes image object 5 under the
                    ' resource name /Im0; MediaBox uses invariant formatting so the decimal
                    ' separator is always a dot.
                    Ascii(w, "3 0 obj" & vbLf &
                             $"<< /Type /Page /Parent 2 0 R " &
                             FormattableString.Invariant($"/MediaBox [0 0 {pageW:F2} {pageH:F2}] ") &
                             $"/Contents 4 0 R /Resources << /XObject << /Im0 5 0 R >> >> " &
                             $">>{vbLf}" &
                             $"endobj{vbLf}")

                    ' q saves the graphics state, cm scales the unit-square image to the page
                    ' size, Do paints /Im0, and Q restores the state.
                    Dim contentStream = FormattableString.Invariant($"q {pageW:F2} 0 0 {pageH:F2} 0 0 cm /Im0 Do Q")

                    ' Object 4: Content stream
                    offsets.Add(fs.Position)
                    ' Length is the string's character count, which equals its byte count because
                    ' the content is pure ASCII; the line feed before endstream is not counted.
                    Ascii(w, $"4 0 obj{vbLf}<< /Length {contentStream.Length} >>{vbLf}stream{vbLf}")
                    Ascii(w, contentStream)
                    Ascii(w, $"{vbLf}endstream{vbLf}endobj{vbLf}")

                    ' Object 5: Image XObject (DCT/JPEG)
                    offsets.Add(fs.Position)
                    ' DCTDecode lets the JPEG bytes be embedded unchanged; DeviceRGB with 8 bits
                    ' per component describes a three-channel JPEG.
                    Ascii(w, $"5 0 obj{vbLf}" &
                             $"<< /Type /XObject /Subtype /Image " &
                             $"/Width {imgW} /Height {imgH} " &
                             $"/ColorSpace /DeviceRGB /BitsPerComponent 8 " &
                             $"/Filter /DCTDecode /Length {jpgBytes.Length} >>{vbLf}stream{vbLf}")
                    ' The image bytes are written raw rather than through Ascii, which would
                    ' corrupt binary data.
                    w.Write(jpgBytes)
                    Ascii(w, $"{vbLf}endstream{vbLf}endobj{vbLf}")

                    ' xref
                    Dim xrefPos = fs.Position
                    ' The xref subsection starts at object 0 and counts the free entry plus five
                    ' objects, six in total.
                    Ascii(w, $"xref{vbLf}0 {offsets.Count + 1}{vbLf}")
                    ' Each xref entry must be exactly 20 bytes: a 10-digit offset, a space, a
                    ' 5-digit generation, a space, n or f, a space and a line feed.
                    Ascii(w, $"0000000000 65535 f {vbLf}")
                    For Each off In offsets
                        Ascii(w, off.ToString("D10") & " 00000 n " & vbLf)
                    Next

                    ' Size matches the xref entry count, and startxref gives the byte offset where
                    ' the xref keyword begins.
                    Ascii(w, $"trailer{vbLf}<< /Size {offsets.Count + 1} /Root 1 0 R >>{vbLf}")
                    Ascii(w, $"startxref{vbLf}{xrefPos}{vbLf}%%EOF")

                End Using
            End Using
        End Sub

        ''' <summary>
        ''' ASCII encoding turns any non-ASCII character into '?', so only plain ASCII text should
        ''' pass through here.
        ''' </summary>
        Private Shared Sub Ascii(bw As System.IO.BinaryWriter, s As String)
            bw.Write(System.Text.Encoding.ASCII.GetBytes(s))
        End Sub

        ' --------------------------------------------------------
        '  DWG export (via ODA File Converter)
        ' --------------------------------------------------------

        ''' <summary>
        ''' Exports <paramref name="entities"/> to a DWG file at
        ''' <paramref name="destPath"/> using the ODA File Converter.
        ''' Returns True on success; shows a message and returns False
        ''' if the converter is not installed or produces no output.
        ''' </summary>
        Public Shared Function ExportDwg(entities As IEnumerable(Of EntityBase),
                                          srcDoc As DrawingDocument,
                                          destPath As String,
                                          owner As IWin32Window) As Boolean
            ' Without a converter, the method returns before any temporary folder is created.
            Dim odaExe = FindOdaExe()
            If odaExe Is Nothing Then
                MessageBox.Show(Localization.Loc.T("DrawingExporter_Msg_OdaNotFound"),
                                Localization.Loc.T("DrawingExporter_Title_ExportDwg"),
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If

            ' Use a temp DrawingDocument so blocks/layers travel with entities
            Dim tempDir = System.IO.Path.Combine(System.IO.Path.GetTempPath(),
                          "MiniCAD_exp_" & System.IO.Path.GetRandomFileName())
            Dim inDir = System.IO.Path.Combine(tempDir, "in")
            Dim outDir = System.IO.Path.Combine(tempDir, "out")
            System.IO.Directory.CreateDirectory(inDir)
            System.IO.Directory.CreateDirectory(outDir)
            Try
                ' Write temp DXF
                Dim tmpDoc As New DrawingDocument() With {.Units = srcDoc.Units, .DrawingScale = srcDoc.DrawingScale}
                For Each kvp In srcDoc.Layers
                    tmpDoc.Layers(kvp.Key) = kvp.Value
                Next
                ' Copy block definitions with cloned entities.
                For Each kvp In srcDoc.Blocks
                    Dim srcBlk = kvp.Value
                    If srcBlk Is Nothing Then Continue For
                    ' Each block is rebuilt under its source key with clones of its entities, so
                    ' the temp document gets its own block contents.
                    Dim newBlk As New BlockDefinition(srcBlk.Name) With {
                        .BasePoint = srcBlk.BasePoint,
                        .Description = srcBlk.Description}
                    For Each inner In srcBlk.Entities
                        DecomposeEntityForExport(inner.Clone(), newBlk.Entities)
                    Next
                    For Each inner In newBlk.Entities
                        ' Handles are blanked only on the entities placed in the temp document.
                        inner.Handle = ""
                    Next
                    tmpDoc.Blocks(kvp.Key) = newBlk
                Next

                ' Only the passed entities are exported, yet every block and layer of srcDoc
                ' travels with them.
                For Each ent In entities
                    DecomposeEntityForExport(ent.Clone(), tmpDoc.Entities)
                Next
                For Each ent In tmpDoc.Entities
                    ent.Handle = ""
                Next

                ' Make sure every layer referenced by entities (including those
                ' inside block definitions) exists in the layer table.
                For Each ent In tmpDoc.Entities
                    ' Entities with a null or empty layer name add no layer entry.
                    If Not String.IsNullOrEmpty(ent.Layer) Then
                        tmpDoc.EnsureLayer(ent.Layer)
                    End If
                Next
                For Each blk In tmpDoc.Blocks.Values
                    For Each inner In blk.Entities
                        If Not String.IsNullOrEmpty(inner.Layer) Then
                            tmpDoc.EnsureLayer(inner.Layer)
                        End If
                    Next
                Next

                Dim dxfPath = System.IO.Path.Combine(inDir, "export.dxf")
                Dim dxfWriter As New DxfWriter()
                dxfWriter.WriteFile(dxfPath, tmpDoc)

                ' Run ODA File Converter
                Dim args = $"""{inDir}"" ""{outDir}"" ACAD2018 DWG 0 0 *.*"
                Dim psi As New ProcessStartInfo(odaExe, args) With {
                    .WindowStyle = ProcessWindowStyle.Hidden,
                    .UseShellExecute = False,
                    .CreateNoWindow = True,
                    .RedirectStandardOutput = True,
                    .RedirectStandardError = True
                }
                Using proc = Process.Start(psi)
                    ' Both pipes are drained on separate tasks so the converter cannot stall on a
                    ' full output buffer while this thread waits; the text read is discarded.
                    Dim stdoutTask = Task.Run(Function() proc.StandardOutput.ReadToEnd())
                    Dim stderrTask = Task.Run(Function() proc.StandardError.ReadToEnd())
                    ' After 60 seconds the process is killed, and errors from Kill, such as the
                    ' process having just exited, are ignored.
                    If Not proc.WaitForExit(60000) Then
                        Try
                            proc.Kill()
                        Catch ex As Exception
                        End Try
                    End If
                    stdoutTask.Wait()
                    stderrTask.Wait()
                End Using

                Dim dwgOut = System.IO.Path.Combine(outDir, "export.dwg")
                ' export.dwg is preferred, otherwise the first .dwg found in outDir is used; no
                ' DWG at all means a message and False.
                If Not System.IO.File.Exists(dwgOut) Then
                    Dim dwgs = System.IO.Directory.GetFiles(outDir, "*.dwg")
                    If dwgs.Length = 0 Then
                        MessageBox.Show(Localization.Loc.T("DrawingExporter_Msg_OdaNoOutput"),
                                        Localization.Loc.T("DrawingExporter_Title_ExportDwg"),
                                        MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return False
                    End If
                    dwgOut = dwgs(0)
                End If

                ' An existing file at destPath is overwritten.
                System.IO.File.Copy(dwgOut, destPath, True)
                Return True
            Finally
                ' The Finally block also runs on the early Return False, and delete errors are
                ' swallowed so they cannot change the export result.
                Try
                    System.IO.Directory.Delete(tempDir, True)
                Catch ex As Exception
                End Try
            End Try
        End Function

        Private Shared Sub DecomposeEntityForExport(e As EntityBase,
                                                     target As List(Of EntityBase))
            ' The entity is added unchanged, and both call sites rely on this to place each clone
            ' in its target list.
            target.Add(e)
        End Sub

        ''' <summary>
        ''' Searches well-known install paths for ODAFileConverter.exe.
        ''' Returns the full path, or Nothing if not found.
        ''' </summary>
        Private Shared Function FindOdaExe() As String
            ' Roots are searched in the order ProgramW6432, ProgramFiles, ProgramFilesX86 and the
            ' first match wins; the same path may appear twice, which only repeats a check.
            Dim searchRoots As New List(Of String)
            ' Try environment variable first
            Dim progW6432 = Environment.GetEnvironmentVariable("ProgramW6432")
            Dim progFiles = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
            Dim progX86 = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86)
            If Not String.IsNullOrEmpty(progW6432) Then searchRoots.Add(progW6432)
            If Not String.IsNullOrEmpty(progFiles) Then searchRoots.Add(progFiles)
            If Not String.IsNullOrEmpty(progX86) Then searchRoots.Add(progX86)

            For Each root In searchRoots
                Dim odaRoot = System.IO.Path.Combine(root, "ODA")
                If Not System.IO.Directory.Exists(odaRoot) Then Continue For
                ' Find any subdirectory containing ODAFileConverter.exe
                For Each subDir In System.IO.Directory.GetDirectories(odaRoot)
                    Dim candidate = System.IO.Path.Combine(subDir, "ODAFileConverter.exe")
                    If System.IO.File.Exists(candidate) Then Return candidate
                Next
                ' Also try directly in odaRoot
                Dim direct = System.IO.Path.Combine(odaRoot, "ODAFileConverter.exe")
                If System.IO.File.Exists(direct) Then Return direct
            Next

            Return Nothing
        End Function

    End Class

End Namespace
