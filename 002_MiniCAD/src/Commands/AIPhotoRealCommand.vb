Imports MiniCAD.Drawing
Imports MiniCAD.Entities
Imports MiniCAD.Forms
Imports MiniCAD.Localization
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms

Namespace MiniCAD.Commands
    ''' <summary>
    ''' Photo-realistic AI rendering of the currently loaded 3D scene.
    '''
    ''' For scenes ALREADY converted to blocks (rack loaded via "Load Rack" — the
    ''' command intentionally skips Populate3DBlocks because it already places
    ''' blocks with labels/metadata), we SKIP Populate3DBlocksCommand and use the
    ''' existing BlockReferences in the document directly.
    '''
    ''' The bitmap sent to gpt-image-1 shows ONLY the racks (3D-WIRE layer). No
    ''' bench, floor, walls or cable management trays are included in the image
    ''' or passed as reference to the model.
    '''
    ''' The layer visibility is restored immediately after export, so it only
    ''' changes for the few milliseconds of the snapshot.
    ''' </summary>
    Public Class AIPhotoRealCommand

        ' Long side of the render target — gpt-image-1 input cap
        Private Const RenderTargetLongSidePx As Integer = 1536

        ' Margin around the projected bounding box of the racks, measured as a
        ' fraction of its width/height. Generous margin prevents the model from
        ' cropping/rescaling the primary subject.
        Private Const FrameMarginFrac As Double = 0.08

        ' XY proximity tolerance (mm) to match a rack instance with its Z-range
        Private Const PosTolerance As Double = 0.5

        ''' <summary>
        ''' Renders only the 3D-WIRE racks that match blocks picked inside pickedRect, then opens
        ''' the AI dialog. Returns with a message and no changes when nothing usable is found.
        ''' </summary>
        Public Shared Sub Run(canvas As DrawingCanvas, pickedRect As RectangleF, owner As IWin32Window)
            Dim doc = canvas.Document

            ' 1) Locate candidate block references inside the picked rectangle.
            '    Their insertion points coincide with the 3D-WIRE source lines,
            '    which lets us pick the real rack by its InsertionPoint and
            '    recover the height range (Z-range).
            Dim candidates = Populate3DBlocksCommand.FindCandidates(doc, pickedRect)
            ' Return before any conversion or layer change, so an empty pick leaves the document
            ' untouched.
            If candidates.Count = 0 Then
                MessageBox.Show(
                    Loc.T("AIPhotoRealCommand_Msg_NoCandidates"),
                    Loc.T("AIPhotoRealCommand_Title"),
                    MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' 2) If something remains to convert (doc without 3D-WIRE blocks),
            '    run Populate3DBlocks; if the scene already has blocks, skip it
            '    and reuse those real instances. Note FindCandidates *always*
            '    returns InternalGenerated blocks (on the WIREGRID layer),
            '    so the real indicator must be the type of entities already
            '    present on the target layer.
            Dim hasRealBlock =
                doc.Entities.OfType(Of BlockReference)() _
                   .Any(Function(b) Not b.Is3DSuppressed _
                           AndAlso String.Equals(b.Layer, "3D-WIRE",
                                                 StringComparison.OrdinalIgnoreCase))

            ' These stay 0 when conversion is skipped. Only cvtFailLoad affects the message shown
            ' when no rack matches.
            Dim cvtInserted = 0, cvtSuppressed = 0, cvtFailLoad = 0
            If Not hasRealBlock Then
                Dim popCmd = New Populate3DBlocksCommand(canvas)
                Dim result = popCmd.PopulateFor(candidates)
                cvtInserted = result.inserted
                cvtSuppressed = result.Skipped
                cvtFailLoad = result.Failed
            End If

            ' 3) Collect the block references on the 3D-WIRE layer.
            Dim rackBlocks As New List(Of BlockReference)
            For Each b2 In doc.Entities
                Dim br = TryCast(b2, BlockReference)
                If br IsNot Nothing AndAlso
                   String.Equals(br.Layer, "3D-WIRE", StringComparison.OrdinalIgnoreCase) Then
                    rackBlocks.Add(br)
                End If
            Next

            ' 4) For each candidate find the rack block at the same XY position
            '    (±PosTolerance mm) and take its real BoundingBox + Z-range.
            Dim viewingBounds As RectangleF? = Nothing
            Dim zMin As Double = Double.MaxValue
            Dim zMax As Double = Double.MinValue
            Dim anyMatched = False
            For Each c In candidates
                ' The lambda reads the candidate through this local.
                Dim cCopy = c
                ' Uses XY distance and takes the first block in range, with the bound inclusive.
                ' Example: offsets 0.3 and 0.4 give exactly 0.5, which still matches. Other blocks
                ' at the same spot are ignored.
                Dim rack = rackBlocks.Find(
                    Function(b) Math.Sqrt(
                        (b.InsertionPoint.X - cCopy.InsertionPoint.X) ^ 2 +
                        (b.InsertionPoint.Y - cCopy.InsertionPoint.Y) ^ 2) <= PosTolerance)
                ' Candidates with no rack at their insertion point are skipped silently.
                If rack Is Nothing Then Continue For
                viewingBounds = EntityBase.UnionBounds(viewingBounds, rack.GetBoundingBox())
                Dim zr = rack.GetZRange()
                ' A rack without a Z-range still widens the XY bounds but does not count as
                ' matched. If it is the only rack found, the command aborts.
                If zr.HasValue Then
                    zMin = Math.Min(zMin, zr.Value.Item1)
                    zMax = Math.Max(zMax, zr.Value.Item2)
                    anyMatched = True
                End If
            Next

            ' Both an XY footprint and a height range are needed to frame the projection.
            If Not anyMatched OrElse Not viewingBounds.HasValue Then
                Dim why As String
                ' Blocks that failed to import are the likelier cause, so that count is reported
                ' first.
                If cvtFailLoad > 0 Then
                    why = Loc.T("AIPhotoRealCommand_Why_ImportFailed", cvtFailLoad)
                Else
                    why = Loc.T("AIPhotoRealCommand_Why_CheckCatalog")
                End If
                MessageBox.Show(
                    Loc.T("AIPhotoRealCommand_Msg_NoValidBlocks", why),
                    Loc.T("AIPhotoRealCommand_Title"),
                    MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' Fallback so the projection never receives the Double sentinels.
            If zMin = Double.MaxValue Then zMin = 0.0
            If zMax = Double.MinValue Then zMax = 0.0

            ' 5) Snapshot the layer visibility, then set it so that ONLY 3D-WIRE
            '    is visible: here we want the rack ALONE in the image.
            Dim savedLayerVis As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
            ' Every layer is captured before any change, so the Finally block can put back the
            ' exact prior state.
            For Each kvp In doc.Layers
                savedLayerVis(kvp.Key) = kvp.Value.IsVisible
            Next

            Dim pngPath As String = Nothing

            ' Try/Finally restores visibility even if projection, rendering or saving throws. In
            ' that case the dialog is never opened.
            Try
                For Each layer In doc.Layers.Values
                    ' Every layer except 3D-WIRE is hidden, matched case-insensitively.
                    layer.IsVisible = String.Equals(layer.Name, "3D-WIRE",
                                                    StringComparison.OrdinalIgnoreCase)
                Next

                ' Compute the projected bounding rectangle by testing the
                ' 4 footprint corners × (zMin, zMax). Isometric screen-X/Y
                ' are linear in (world X, Y, Z) so the extremes of these 8 points
                ' fully describe the projected rectangle (plus margins).
                Dim vp3dFrame As New Viewport3D()
                vp3dFrame.SetMode(View3DMode.Isometric)
                vp3dFrame.RenderMode = RenderMode3D.Rendered

                Dim pxMin = Double.MaxValue, pyMin = Double.MaxValue
                Dim pxMax = Double.MinValue, pyMax = Double.MinValue
                For Each cx In {viewingBounds.Value.Left, viewingBounds.Value.Right}
                    For Each cy In {viewingBounds.Value.Top, viewingBounds.Value.Bottom}
                        For Each zHeight In {zMin, zMax}
                            Dim pt = vp3dFrame.ProjectToPlane(cx, cy, zHeight)
                            pxMin = Math.Min(pxMin, pt.X) : pxMax = Math.Max(pxMax, pt.X)
                            pyMin = Math.Min(pyMin, pt.Y) : pyMax = Math.Max(pyMax, pt.Y)
                        Next
                    Next
                Next
                ' Math.Max keeps a nonzero margin for a flat span. Example: a span of 1000 gives
                ' 80 on each side, 1160 in total.
                Dim margX = Math.Max(pxMax - pxMin, 1.0) * FrameMarginFrac
                Dim margY = Math.Max(pyMax - pyMin, 1.0) * FrameMarginFrac
                Dim viewWindow As New RectangleF(
                    CSng(pxMin - margX),
                    CSng(pyMin - margY),
                    CSng(pxMax - pxMin + 2 * margX),
                    CSng(pyMax - pyMin + 2 * margY))

                ' The long side is capped at RenderTargetLongSidePx, with a dark background behind
                ' the racks.
                Using bmp = MiniCAD.DXF.DrawingExporter.RenderRegionToBitmap(
                        doc, vp3dFrame, viewWindow,
                        Color.FromArgb(30, 30, 40), RenderTargetLongSidePx)
                    ' Eight hex characters of a new GUID keep concurrent runs from overwriting
                    ' each other. The file is not deleted here.
                    pngPath = Path.Combine(Path.GetTempPath(),
                        "MiniCAD_AIRef_" & Guid.NewGuid().ToString("N").Substring(0, 8) & ".png")
                    bmp.Save(pngPath, Imaging.ImageFormat.Png)
                End Using
            Finally
                ' Restore the original layer visibility
                For Each kvp In savedLayerVis
                    Dim li As LayerInfo = Nothing
                    ' Layers removed since the snapshot are skipped.
                    If doc.Layers.TryGetValue(kvp.Key, li) Then li.IsVisible = kvp.Value
                Next
                canvas.InvalidateScene()
            End Try

            ' Opened only after visibility is restored, so the drawing is back to normal behind
            ' the dialog.
            Using dlg = New AIRenderingForm({pngPath}, BuildPrompt())
                dlg.ShowDialog(owner)
            End Using

        End Sub

        ''' <summary>
        ''' Read on every run, so a prompt edited in Settings applies at the next run.
        ''' </summary>
        Private Shared Function BuildPrompt() As String
            ' Editable from the Settings dialog → "AI Photo-Real Prompt" tab.
            Return AppSettings.AIPhotoRealPrompt
        End Function

    End Class
End Namespace
