Option Explicit On
Option Strict On
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports MiniCAD.Drawing
Imports MiniCAD.Entities
Imports MiniCAD.Forms
Imports MiniCAD.DXF
Imports MiniCAD.Localization

Namespace MiniCAD.Commands

    ''' <summary>
    ''' Esegue il disegno prospettico 3D: apre il dialog parametri, crea un
    ''' <see cref="Viewport3D"/> temporaneo con proiezione prospettica, calcola
    ''' il bounding e il frame (margine 8%), renderizza l'immagine off-screen
    ''' con <see cref="DrawingExporter.RenderRegionToBitmap"/>, e apre
    ''' <see cref="PerspectiveResultForm"/> per la visualizzazione e il salvataggio.
    ''' </summary>
    Public Class PerspectiveViewCommand

        ' Lato maggiore dell'immagine renderizzata e frazione usata come margine attorno agli oggetti.
        Private Const RenderTargetLongSidePx As Integer = 1600
        Private Const FrameMarginFrac As Double = 0.08

        ' Default di camera: eye a 1680 mm AFF (altezza d'uomo); altezza scena
        ' di 2700 mm AFF usata quando nessun oggetto ha un range Z.
        Private Const DefaultEyeHeightMm As Double = 1680.0
        Private Const DefaultSceneHeightMm As Double = 2700.0

        ' Materiale di default per oggetti senza MaterialColor esplicito.
        Private Shared ReadOnly DefaultMaterial As MaterialPreset =
            MaterialPresets.StainlessSteel

        ''' <summary>
        ''' Punto di ingresso: prende la <c>rectangleSelection</c> come coverage
        ''' di stampa (cosi' il rendering prospettico corrisponde alla stessa
        ''' regione del rendering 2D per il confronto visivo), preleva gli entity
        ''' che la intersecano, calcola automaticamente la camera del viewer
        ''' allineata al box della scena e apre il dialog parametri con default
        ''' gia' riempiti.
        ''' </summary>
        Public Shared Sub Run(canvas As DrawingCanvas,
                              pickedRect As RectangleF,
                              owner As IWin32Window)
            Dim doc = canvas.Document
            Dim entitiesInRect = doc.GetEntitiesInRect(pickedRect)
            If entitiesInRect.Count = 0 Then
                MessageBox.Show(
                    Loc.T("PerspectiveViewCommand_Msg_NoObjectsInArea"),
                    Loc.T("PerspectiveViewCommand_Title"),
                    MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' Calcola il bounding XY e il range Z dalla scena. Se nessun entity
            ' ha un range Z si usa 0..DefaultSceneHeightMm.
            Dim sceneBBox As RectangleF? = Nothing
            ' zMin stays MaxValue only if no entity reported a Z range. The check below relies on
            ' this.
            Dim zMin As Double = Double.MaxValue
            Dim zMax As Double = Double.MinValue
            For Each ent In entitiesInRect
                sceneBBox = EntityBase.UnionBounds(sceneBBox, ent.GetBoundingBox())
                Dim zr = ent.GetZRange()
                If zr.HasValue Then
                    zMin = Math.Min(zMin, zr.Value.Item1)
                    zMax = Math.Max(zMax, zr.Value.Item2)
                End If
            Next
            ' This exit shows no message, unlike the empty-selection case above.
            If sceneBBox Is Nothing Then Return
            If zMin = Double.MaxValue Then
                zMin = 0.0
                zMax = DefaultSceneHeightMm
            End If

            ' ── Default camera / target derivati dalla scena ─────────────────
            ' - Camera X / Y: fuori dal lato Y dalla scena, ad altezza d'uomo.
            ' - Target X / Y: centro rect.
            ' - Target H: mid-Z di scena, cosi' la camera "guarda" verso gli
            '   oggetti piuttosto che verso un punto in cielo.
            Dim r = sceneBBox.Value
            ' The camera distance is the larger side of the box, but at least 500. Example: a
            ' 3000x1200 box puts the camera 3000 below r.Y, and a 200x100 box puts it 500 below.
            Dim camDepth = Math.Max(CDbl(Math.Max(r.Width, r.Height)), 500.0)
            Dim defCamX As Double = r.X + r.Width / 2.0
            Dim defCamY As Double = r.Y - camDepth
            Dim defCamH As Double = DefaultEyeHeightMm
            Dim defTgtX As Double = r.X + r.Width / 2.0
            Dim defTgtY As Double = r.Y + r.Height / 2.0
            Dim defTgtH As Double = (zMin + zMax) / 2.0

            Dim camX As Double, camY As Double, camH As Double
            Dim tgtX As Double, tgtY As Double, tgtH As Double
            Using dlg As New PerspectiveParamsDialog(defCamX, defCamY, defCamH,
                                                     defTgtX, defTgtY, defTgtH,
                                                     doc.Units)
                If dlg.ShowDialog(owner) <> DialogResult.OK Then Return
                camX = dlg.CameraX
                camY = dlg.CameraY
                camH = dlg.CameraHeight
                tgtX = dlg.TargetX
                tgtY = dlg.TargetY
                tgtH = dlg.TargetHeight
            End Using

            Dim vp3D As New Viewport3D() With {
                .IsPerspective = True,
                .Is3DViewActive = True,
                .CameraX = camX,
                .CameraY = camY,
                .CameraZ = camH,
                .TargetX = tgtX,
                .TargetY = tgtY,
                .TargetZ = tgtH
            }
            ' Non usare vp.Update() interattivo qui: basta inizializzare le basi
            ' della camera.
            vp3D.UpdatePerspectiveBasis()

            ' ── Compute frame ─────────────────────────────────────────────────
            Dim minSx As Double = Double.MaxValue, minSy As Double = Double.MaxValue
            Dim maxSx As Double = Double.MinValue, maxSy As Double = Double.MinValue
            ' All eight corners of the XY box at zMin and zMax are projected, so the frame
            ' encloses the whole scene volume on screen.
            For Each cx As Double In New Double() {r.Left, r.Right}
                For Each cy As Double In New Double() {r.Top, r.Bottom}
                    For Each cz As Double In New Double() {zMin, zMax}
                        Dim c = vp3D.ProjectToPlane(cx, cy, cz)
                        minSx = Math.Min(minSx, c.X) : maxSx = Math.Max(maxSx, c.X)
                        minSy = Math.Min(minSy, c.Y) : maxSy = Math.Max(maxSy, c.Y)
                    Next
                Next
            Next
            ' The floor of 1.0 keeps a nonzero margin when the projected extent collapses.
            ' Example: a span of 1000 gives a pad of 80 per side and a frame 1160 wide.
            Dim padX As Double = Math.Max(maxSx - minSx, 1.0) * FrameMarginFrac
            Dim padY As Double = Math.Max(maxSy - minSy, 1.0) * FrameMarginFrac
            Dim frameRect = New RectangleF(CSng(minSx - padX), CSng(minSy - padY),
                                           CSng(maxSx - minSx + 2 * padX),
                                           CSng(maxSy - minSy + 2 * padY))

            ' ── Render + result form ──────────────────────────────────────────
            ' Closure che rende l'immagine con o senza materiali: il result form
            ' la invoca quando l'utente cambia l'opzione "Materiali".
            Dim baseBitmap As Bitmap = Nothing
            ' The material-free image is rendered first. If it fails, a message is shown and the
            ' result form never opens.
            Try
                Cursor.Current = Cursors.WaitCursor
                baseBitmap = RenderBitmap(doc, vp3D, frameRect, entitiesInRect, useMaterials:=False)
            Catch ex As Exception
                MessageBox.Show(
                    Loc.T("PerspectiveViewCommand_Msg_RenderError", ex.Message),
                    Loc.T("PerspectiveViewCommand_Title"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            Finally
                Cursor.Current = Cursors.Default
            End Try
            ' The lambda reuses the same viewport, frame and entity list, so toggling materials
            ' changes only the render mode. Each render also leaves vp3D.RenderMode at the last
            ' mode used.
            Using resultForm As New PerspectiveResultForm(baseBitmap,
                Function(useMat As Boolean) RenderBitmap(doc, vp3D, frameRect, entitiesInRect, useMat))
                resultForm.ShowDialog(owner)
            End Using
        End Sub

        ''' <summary>
        ''' Esegue il render in bitmap, eventualmente con materiali applicati
        ''' temporaneamente agli oggetti senza <see cref="EntityBase.MaterialColor"/>
        ''' esplicito. Lo stato originale degli entity (vuoto / Empty) viene
        ''' ripristinato in <c>Finally</c>: il rendering non lascia il documento
        ''' modificato anche se va in eccezione.
        ''' </summary>
        Private Shared Function RenderBitmap(document As DrawingDocument,
                                             vp3D As Viewport3D,
                                             frameRect As RectangleF,
                                             entitiesInRect As List(Of EntityBase),
                                             useMaterials As Boolean) As Bitmap
            ' RenderMode: Rendered con i materiali, HiddenLine (bianco e nero) senza.
            vp3D.RenderMode = If(useMaterials, RenderMode3D.Rendered, RenderMode3D.HiddenLine)
            ' RenderMode is set before this early return, so both branches render in the mode that
            ' matches useMaterials.
            If Not useMaterials Then
                Return DrawingExporter.RenderRegionToBitmap(document, vp3D, frameRect,
                    Color.FromArgb(30, 30, 40),
                    RenderTargetLongSidePx)
            End If
            Dim applied = New List(Of EntityBase)
            Try
                For Each ent In entitiesInRect
                    ' Only entities with no explicit material are changed. Each one is recorded in
                    ' applied so it can be reset afterwards.
                    If ent.MaterialColor = Color.Empty Then
                        ent.MaterialColor = DefaultMaterial.Col
                        ent.MaterialSpecular = DefaultMaterial.Specular
                        ent.MaterialShininess = DefaultMaterial.Shininess
                        applied.Add(ent)
                    End If
                Next
                Return DrawingExporter.RenderRegionToBitmap(document, vp3D, frameRect,
                    Color.FromArgb(30, 30, 40),
                    RenderTargetLongSidePx)
            Finally
                ' Fixed values are written here (Empty, 0, 24), not saved ones. Only MaterialColor
                ' is known to have been Empty before the render.
                For Each ent In applied
                    ent.MaterialColor = Color.Empty
                    ent.MaterialSpecular = 0.0
                    ent.MaterialShininess = 24.0
                Next
            End Try
        End Function
    End Class

End Namespace
