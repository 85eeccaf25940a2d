' ExecutePrint configures a PrintDocument with a custom paper size, zero margins and a one-shot
' PrintPage handler. The handler measures the page in millimetres and chooses a fixed or
' fit-to-page scale. It then either draws entities straight onto the printer Graphics in
' millimetre units or, when a 3D render mode is active, draws them to a bitmap that is stretched
' onto the page. Both paths go through BuildPrintViewport and DrawEntities. DrawEntities sets
' shared static drawing context around the loop.
Imports System.Drawing.Printing
Imports System.Drawing.Drawing2D
Imports Viewport = MiniCAD.Drawing.Viewport

Namespace MiniCAD.Drawing
''' <summary>
''' Handles the print pipeline:
'''   1. compute a Viewport whose scale maps the entity world-bounds to the printable area
'''   2. call each entity's Draw(g, vp) with the same code used for on-screen rendering
''' </summary>
Public Class PrintRenderer

    ''' <summary>
    ''' The smaller ratio makes both axes fit. Example: world 200×100 into 277×190 mm gives
    ''' min(1.385, 1.9) = 1.385. Zero extents are clamped to 0.001 to avoid dividing by zero.
    ''' </summary>
    Public Shared Function ComputeFitScale(worldRect As RectangleF,
                                           availWmm As Double,
                                           availHmm As Double) As Double
        Dim w As Double = Math.Max(CDbl(worldRect.Width), 0.001)
        Dim h As Double = Math.Max(CDbl(worldRect.Height), 0.001)
        Return Math.Min(availWmm / w, availHmm / h)
    End Function

    ''' <summary>
    ''' Turns a 1:n ratio into a factor, so 50 gives 0.02; n ≤ 0 falls back to 1.
    ''' </summary>
    Public Shared Function ScaleFromRatio(n As Double) As Double
        Return If(n > 0, 1.0 / n, 1.0)
    End Function

    ''' <summary>
    ''' Centres the scaled drawing inside the margins. If it is larger than the available area, the
    ''' padding is just the margin, so the drawing is anchored top-left and overflows right and
    ''' bottom. Example: world X 0..100, Y 0..50, scale 1, page 297×210, margin 10: padLeft = 10 +
    ''' 88.5 = 98.5, so OriginX = -98.5; padTop = 10 + 70 = 80, so OriginY = 50 + 80 = 130. The
    ''' rectangle's Bottom is treated as the top world Y.
    ''' </summary>
    Public Shared Function BuildPrintViewport(worldRect As RectangleF,
                                              scaleFactor As Double,
                                              pageWmm As Double,
                                              pageHmm As Double,
                                              marginMm As Double) As Viewport
        Dim xMin As Double = worldRect.Left
        Dim yMin As Double = worldRect.Top
        Dim xMax As Double = worldRect.Right
        Dim yMax As Double = worldRect.Bottom
        Dim wx As Double = Math.Max(xMax - xMin, 0.001)
        Dim wy As Double = Math.Max(yMax - yMin, 0.001)
        Dim sw As Double = wx * scaleFactor
        Dim sh As Double = wy * scaleFactor
        Dim avW As Double = pageWmm - 2.0 * marginMm
        Dim avH As Double = pageHmm - 2.0 * marginMm
        Dim padLeft As Double = marginMm + Math.Max(0.0, (avW - sw) / 2.0)
        Dim padTop As Double = marginMm + Math.Max(0.0, (avH - sh) / 2.0)
        Dim vp As New Viewport()
        ' CInt rounds to whole units: millimetres on the direct path, pixels on the bitmap path.
        vp.CanvasWidth = CInt(pageWmm)
        vp.CanvasHeight = CInt(pageHmm)
        vp.Scale = scaleFactor
        vp.OriginX = xMin - padLeft / scaleFactor
        vp.OriginY = yMax + padTop / scaleFactor
        Return vp
    End Function

    ''' <summary>
    ''' Entities on a layer marked invisible are skipped, and entities whose layer is not in
    ''' document.Layers are still drawn. An exception from one entity is swallowed so the rest still
    ''' print. Finally resets IsPrinting and the 3D context but leaves the units context and
    ''' ActiveLayers set.
    ''' </summary>
    Public Shared Sub DrawEntities(g As Graphics, vp As Viewport, document As DrawingDocument,
                                   Optional viewport3D As Viewport3D = Nothing)
        Entities.EntityBase.IsPrinting = True
        DrawingUnitsContext.Current = document.Units
        Viewport3DContext.Current = viewport3D
        Try
            Entities.BlockDefinition.ActiveLayers = document.Layers
            For Each ent In document.Entities
                Dim entLayer As LayerInfo = Nothing
                If document.Layers.TryGetValue(ent.Layer, entLayer) AndAlso Not entLayer.IsVisible Then
                    Continue For
                End If
                Try
                    ent.Draw(g, vp)
                Catch
                End Try
            Next
        Finally
            Entities.EntityBase.IsPrinting = False
            Viewport3DContext.Current = Nothing
        End Try
    End Sub

    Public Shared Sub ExecutePrint(document As DrawingDocument,
                                   worldRect As RectangleF,
                                   printerName As String,
                                   paperWidthMm As Double,
                                   paperHeightMm As Double,
                                   landscape As Boolean,
                                   scaleFactor As Double,
                                   fitToPage As Boolean,
                                   Optional marginMm As Double = 10.0,
                                   Optional viewport3D As Viewport3D = Nothing)

        Using pd As New PrintDocument()
            pd.PrinterSettings.PrinterName = printerName

            ' PaperSize takes hundredths of an inch: 210 mm gives 826.77, which CInt rounds to
            ' 827.
            Dim paperWHundredths As Integer = CInt(paperWidthMm * 100.0 / 25.4)
            Dim paperHHundredths As Integer = CInt(paperHeightMm * 100.0 / 25.4)
            pd.DefaultPageSettings.PaperSize = New PaperSize("Custom", paperWHundredths, paperHHundredths)
            pd.DefaultPageSettings.Landscape = landscape
            pd.DefaultPageSettings.Margins = New Margins(0, 0, 0, 0)

            AddHandler pd.PrintPage, Sub(sender, e)
                                         e.Graphics.PageUnit = GraphicsUnit.Millimeter
                                         e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

                                         ' Converts back to millimetres. In landscape the drawable
                                         ' width is the paper height, so the two are swapped.
                                         Dim pw As Double = CDbl(e.PageSettings.PaperSize.Width) * 25.4 / 100.0
                                         Dim ph As Double = CDbl(e.PageSettings.PaperSize.Height) * 25.4 / 100.0
                                         If e.PageSettings.Landscape Then
                                             Dim t As Double = pw : pw = ph : ph = t
                                         End If

                                         ' The fit uses the same margin that BuildPrintViewport
                                         ' later applies, so a fitted drawing exactly fills one
                                         ' axis of the area inside the margins.
                                         Dim sf As Double = scaleFactor
                                         If fitToPage Then
                                             sf = ComputeFitScale(worldRect, pw - 2.0 * marginMm, ph - 2.0 * marginMm)
                                         End If

                                         If viewport3D IsNot Nothing AndAlso viewport3D.Is3DViewActive AndAlso CInt(viewport3D.RenderMode) <> 0 Then
                                             ' 300 / 25.4, so the bitmap is rendered at 300 pixels
                                             ' per inch; a 210×297 mm page becomes 2480×3508 px.
                                             Dim pxPerMm As Double = 11.811023622047244
                                             Dim bw As Integer = Math.Max(1, CInt(pw * pxPerMm))
                                             Dim bh As Integer = Math.Max(1, CInt(ph * pxPerMm))
                                             ' Scale and margin are converted to pixels so the
                                             ' layout matches the direct millimetre path.
                                             Dim vp As Viewport = BuildPrintViewport(worldRect, sf * pxPerMm, bw, bh, marginMm * pxPerMm)
                                             Using bmp As New Bitmap(bw, bh)
                                                 Using bg As Graphics = Graphics.FromImage(bmp)
                                                     bg.SmoothingMode = SmoothingMode.AntiAlias
                                                     bg.Clear(Color.White)
                                                     ' Flat entities are drawn first, and the 3D scene is
                                                     ' then rendered into the same bitmap.
                                                     DrawEntities(bg, vp, document, viewport3D)
                                                     Renderer3D.DrawScene(bg, bmp, vp, viewport3D, Color.White, document.Entities, document.Layers)
                                                 End Using
                                                 ' PageUnit is millimetres, so the bitmap is
                                                 ' stretched to cover the whole page size.
                                                 e.Graphics.DrawImage(bmp, New RectangleF(0, 0, CSng(pw), CSng(ph)))
                                             End Using
                                         Else
                                             Dim vp2 As Viewport = BuildPrintViewport(worldRect, sf, pw, ph, marginMm)
                                             DrawEntities(e.Graphics, vp2, document, viewport3D)
                                         End If
                                     End Sub

            ' The handler runs during Print and never sets HasMorePages, so exactly one page is
            ' produced.
            pd.Print()
        End Using

    End Sub

End Class
End Namespace
