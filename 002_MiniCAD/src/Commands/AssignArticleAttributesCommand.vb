' Lets the user click a block reference on the canvas, edit its first attribute in a dialog and,
' when the AsOfferte integration is on, export the block's geometry to a b2D_-prefixed .dwg and
' record an article for it. OnMouseDown drives the flow. FindBlockAt picks the smallest visible
' block under the cursor, EnsureFiveAttributes pads the attributes, and the dialog result updates
' the document. PromptSaveBlockDwg then runs before SaveArticoloToExtra, because the relative dwg
' path it returns is passed into the article record. The folder lookup and the article insert both
' pick a web API client or a direct SQL connection from the same AppSettings flag.
Imports System.Drawing
Imports System.Windows.Forms
Imports MiniCAD.Drawing
Imports MiniCAD.Entities
Imports MiniCAD.DXF
Imports MiniCAD.Localization

Namespace MiniCAD.Commands
    Public Class AssignArticleAttributesCommand
        Inherits CommandBase

        ''' <summary>Prefisso file "faccia 2D" dei blocchi articolo.</summary>
        Private Const Blk2DPrefix As String = "b2D_"

        Public Sub New(canvas As DrawingCanvas)
            MyBase.New(canvas)
        End Sub

        Public Overrides Sub Activate()
            MyBase.Activate()
            SetPrompt(Loc.T("AssignArticleAttributesCommand_Prompt_ClickBlock"))
        End Sub

        Public Overrides Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF)
            ' A right click cancels, which raises CommandCancelled; a left click that hits a block
            ' always ends with Finish, even if the dialog is dismissed.
            If e.Button = MouseButtons.Right Then
                Cancel()
            ElseIf e.Button = MouseButtons.Left Then
                ' When no block is hit, the command stays active and only changes the prompt, so
                ' the user can click again.
                Dim hit = FindBlockAt(worldPt)
                If hit Is Nothing Then
                    SetPrompt(Loc.T("AssignArticleAttributesCommand_Prompt_NoBlockFound"))
                    Return
                End If
                ' Runs before the dialog so that Attributes(0) exists. Only that first slot is
                ' read here and written back.
                EnsureFiveAttributes(hit)
                Using dlg As New AssignArticleAttributesDialog(hit.Attributes(0), "")
                    If dlg.ShowDialog(_canvas.FindForm()) = DialogResult.OK Then
                        hit.Attributes(0) = dlg.ModelText
                        Document.IsModified = True
                        _canvas.InvalidateScene()

                        ' ── Sync "Catalogo Codici" (AsOfferte.Extra) ─────────────────
                        ' Solo in AsOfferte con modello o sorgente valorizzati.
                        If AppSettings.UseAsOfferte AndAlso
                           (Not String.IsNullOrWhiteSpace(dlg.ModelText) OrElse dlg.SourceArticoloIdx > 0) Then
                            ' L'utente sceglie (e crea) il .dwg del blocco 2D nella
                            ' cartella 2D della licenza. Annullare non blocca il
                            ' salvataggio DB.
                            Document.EnsureLayer("2D-WIRE")
                            ' EnsureLayer runs first so that the 2D-WIRE layer exists before the
                            ' block is moved onto it. The export below then uses this layer.
                            hit.Layer = "2D-WIRE"
                            BlockUniqueCode.EnsureCode(hit, False)
                            ' The result is Nothing when the save dialog is cancelled or the
                            ' export fails. The article is still saved with that value.
                            Dim acad2D = PromptSaveBlockDwg(hit, dlg.ModelText, dlg.DestFolderIdx)
                            SaveArticoloToExtra(dlg.DestFolderIdx, dlg.ModelText,
                                                dlg.SourceArticoloIdx, acad2D, dlg.ExtraData)
                        End If
                    End If
                End Using
                Finish()
            End If
        End Sub

        ''' <summary>Inserisce il record articolo nella folder Extra via API o via DB.</summary>
        Private Sub SaveArticoloToExtra(destFolderIdx As Integer, modello As String,
                                        sourceIdx As Integer, acadBlk2D As String,
                                        extra As MiniCADLicensing.AsOfferteRepository.ExtraArticoloData)
            ' Any exception from either path ends up as a warning box, so the click still reaches
            ' Finish.
            Try
                If AppSettings.AsOfferteUsesApi Then
                    Dim lic = MiniCAD.Licensing.LicenseGate.CurrentLicense
                    MiniCADLicensing.AcadSelectorApiClient.InsertExtraArticolo(
                        AppSettings.AsOfferteApiBaseUrl, lic.ApiKey,
                        lic.TableName, lic.CodiceCliente,
                        destFolderIdx, modello, sourceIdx, acadBlk2D, extra)
                Else
                    Using cn As New SqlClient.SqlConnection(AppSettings.AsOfferteConnectionString)
                        cn.Open()
                        Dim folderIdx = destFolderIdx
                        ' On the DB path, a destination index of zero or less means no folder was
                        ' chosen, and the Extra root index is used instead. The API path passes
                        ' the index unchanged.
                        If folderIdx <= 0 Then
                            folderIdx = MiniCADLicensing.AsOfferteRepository.GetOrCreateExtraRootIdx(cn)
                        End If
                        MiniCADLicensing.AsOfferteRepository.InsertArticolo(
                            cn, folderIdx, modello, sourceIdx, acadBlk2D, extra)
                    End Using
                End If
            Catch ex As Exception
                MessageBox.Show(Loc.T("AssignArticleAttributesCommand_Msg_ExtraSaveFailed", ex.Message),
                                Loc.T("AssignArticleAttributesCommand_Caption_Extra"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Sub

        ''' <summary>
        ''' Apre il dialog di salvataggio .dwg per il blocco b2D_*. La cartella
        ''' iniziale e' la cartella Extra della licenza sotto la cartella base 2D
        ''' di AppSettings. Ritorna il path relativo da salvare in acad_blk2d,
        ''' o Nothing se annullato.
        ''' </summary>
        Private Function PromptSaveBlockDwg(hit As BlockReference, modello As String,
                                            destFolderIdx As Integer) As String
            Dim base2D = AppSettings.BlocksBasePath
            ' Sottocartella iniziale = cartella Extra (Catalogo Codici) della licenza.
            Dim extraSub As String = "EXTRA"
            ' If the lookup fails in any way, extraSub stays "EXTRA".
            Try
                If AppSettings.AsOfferteUsesApi Then
                    Dim lic = MiniCAD.Licensing.LicenseGate.CurrentLicense
                    extraSub = MiniCADLicensing.AcadSelectorApiClient.GetExtraFolderPath(
                        AppSettings.AsOfferteApiBaseUrl, lic.ApiKey,
                        lic.TableName, lic.CodiceCliente, destFolderIdx)
                Else
                    Using cn As New SqlClient.SqlConnection(AppSettings.AsOfferteConnectionString)
                        cn.Open()
                        extraSub = MiniCADLicensing.AsOfferteRepository.GetExtraFolderPath(
                            cn, destFolderIdx)
                    End Using
                End If
            Catch
                ' fallback: sottocartella "EXTRA"
            End Try
            ' Example: base "C:\Blk" and extraSub "EXTRA" give "C:\Blk\EXTRA". An empty base uses
            ' extraSub alone.
            Dim initialDir = If(String.IsNullOrWhiteSpace(base2D), extraSub, System.IO.Path.Combine(base2D, extraSub))

            Dim canvasForm = _canvas.FindForm()
            Using dlg As New SaveFileDialog()
                dlg.Title = Loc.T("AssignArticleAttributesCommand_Dlg_SaveDwgTitle")
                dlg.Filter = Loc.T("AssignArticleAttributesCommand_Filter_Dwg") & "|*.dwg"
                dlg.DefaultExt = "dwg"
                dlg.AddExtension = True
                dlg.OverwritePrompt = True
                ' Example: model "A/B 10" suggests "b2D_A_B 10.dwg", because '/' is an invalid
                ' file-name character.
                dlg.FileName = Blk2DPrefix & MakeSafeFileName(modello) & ".dwg"
                Try
                    If Not String.IsNullOrWhiteSpace(initialDir) Then
                        ' The missing folder is created so the dialog can open inside it. Any
                        ' error here falls to the Catch, and the dialog uses its default folder.
                        If Not System.IO.Directory.Exists(initialDir) Then
                            System.IO.Directory.CreateDirectory(initialDir)
                        End If
                        dlg.InitialDirectory = initialDir
                    End If
                Catch
                    ' cartella non valida → il dialog parte dalla default
                End Try

                If dlg.ShowDialog(canvasForm) <> DialogResult.OK Then Return Nothing

                ' The prefix is added after the dialog. If that gives an existing file, the dialog
                ' is shown again on the prefixed name so the overwrite prompt checks it.
                Dim fullPath = EnsureBlk2DPrefix(dlg.FileName)
                ' Example: the user saves "cappa.dwg", which becomes "b2D_cappa.dwg". If that file
                ' exists, the dialog reopens on the prefixed name so OverwritePrompt applies to
                ' it. The loop ends when the chosen name already had the prefix or the prefixed
                ' file does not exist.
                Do While Not String.Equals(fullPath, dlg.FileName, StringComparison.OrdinalIgnoreCase) AndAlso
                         System.IO.File.Exists(fullPath)
                    dlg.FileName = fullPath
                    If dlg.ShowDialog(canvasForm) <> DialogResult.OK Then Return Nothing
                    fullPath = EnsureBlk2DPrefix(dlg.FileName)
                Loop
                Dim toExport As List(Of EntityBase)
                If hit.Definition IsNot Nothing Then
                    ' The definition is exploded at PointF.Empty on the block's layer, which is
                    ' 2D-WIRE at this point. The dwg therefore holds the definition's geometry
                    ' rather than the placed reference.
                    toExport = hit.Definition.Explode(PointF.Empty, 1.0, 1.0, 0.0, hit.Layer, 0.0, False)
                Else
                    toExport = New List(Of EntityBase) From {hit}
                End If
                If Not DrawingExporter.ExportDwg(toExport, Document, fullPath, canvasForm) Then _
                    Return Nothing

                ' Path relativo alla cartella base 2D per acad_blk2d.
                Return MakeAcadBlk2DRelative(base2D, fullPath)
            End Using
        End Function

        ''' <summary>Path relativo del dwg rispetto alla cartella base 2D.</summary>
        Private Shared Function MakeAcadBlk2DRelative(base2D As String, fullPath As String) As String
            ' Example: base "C:\Blk\" is trimmed to "C:\Blk", and "C:\Blk\EXTRA\b2D_x.dwg" becomes
            ' "EXTRA\b2D_x.dwg". The separator check stops "C:\Blk2\..." from matching.
            Dim baseT = (If(base2D, "")).TrimEnd("\"c, "/"c)
            If baseT.Length > 0 AndAlso fullPath.Length > baseT.Length AndAlso
               (fullPath(baseT.Length) = "\"c OrElse fullPath(baseT.Length) = "/"c) AndAlso
               fullPath.StartsWith(baseT, StringComparison.OrdinalIgnoreCase) Then
                Return fullPath.Substring(baseT.Length).TrimStart("\"c, "/"c)
            End If
            ' Fallback: keep the text after the last "\2D\", so "E:\dati\2D\EXTRA\b2D_x.dwg" gives
            ' "EXTRA\b2D_x.dwg". If there is no such segment, only the file name is kept.
            Dim i = fullPath.LastIndexOf("\2D\", StringComparison.OrdinalIgnoreCase)
            If i >= 0 Then Return fullPath.Substring(i + "\2D\".Length).TrimStart("\"c, "/"c)
            Return System.IO.Path.GetFileName(fullPath)
        End Function

        ' Garantisce il prefisso b2D_ nel nome file scelto.
        Private Shared Function EnsureBlk2DPrefix(fullPath As String) As String
            Dim dir = System.IO.Path.GetDirectoryName(fullPath)
            Dim fname = System.IO.Path.GetFileName(fullPath)
            ' The check ignores case, so "B2D_x.dwg" is left as it is.
            If Not fname.StartsWith(Blk2DPrefix, StringComparison.OrdinalIgnoreCase) Then
                fname = Blk2DPrefix & fname
            End If
            Return If(String.IsNullOrEmpty(dir), fname, System.IO.Path.Combine(dir, fname))
        End Function

        ''' <summary>Nome file sicuro: rimuove i caratteri proibiti in Windows.</summary>
        Private Shared Function MakeSafeFileName(name As String) As String
            Dim s = (If(name, "")).Trim()
            ' An empty or blank model gives the suggested name "b2D_blocco.dwg".
            If s.Length = 0 Then Return "blocco"
            For Each c In System.IO.Path.GetInvalidFileNameChars()
                s = s.Replace(c, "_"c)
            Next
            Return s
        End Function

        ''' <summary>
        ''' Left empty on purpose: this command reacts only to mouse-down clicks.
        ''' </summary>
        Public Overrides Sub OnMouseMove(e As MouseEventArgs, worldPt As PointF)
        End Sub

        Public Overrides Sub OnMouseUp(e As MouseEventArgs, worldPt As PointF)
        End Sub


        Private Shared Sub EnsureFiveAttributes(br As BlockReference)
            ' Pads or truncates to exactly five slots and turns Nothing into "". Example: ["A",
            ' Nothing, "C"] becomes ["A", "", "C", "", ""]; with seven values, the first five are
            ' kept.
            If br.Attributes Is Nothing OrElse br.Attributes.Length <> 5 Then
                Dim old = If(br.Attributes, New String(-1) {})
                Dim arr(4) As String
                For i = 0 To 4
                    arr(i) = If(i < old.Length AndAlso old(i) IsNot Nothing, old(i), "")
                Next
                br.Attributes = arr
            End If
        End Sub


        Private Function FindBlockAt(worldPt As PointF) As BlockReference
            ' The hit tolerance is 8 screen pixels converted to world units, so it follows the
            ' zoom level.
            Dim w = _canvas.Viewport.ScreenLenToWorld(8)
            Dim best As BlockReference = Nothing
            Dim bestArea = Double.MaxValue

            For Each ent In Document.Entities
                If TypeOf ent Is BlockReference AndAlso ent.IsVisible AndAlso ent.HitTest(worldPt, w) Then
                    Dim bb = ent.GetBoundingBox()
                    ' The smallest box area wins, which picks the innermost of overlapping blocks.
                    ' A block without a box counts as area 0. On a tie, the first block in
                    ' Entities is kept because the comparison is strict.
                    Dim area = If(bb.HasValue, CDbl(bb.Value.Width) * CDbl(bb.Value.Height), 0.0)
                    If area < bestArea Then
                        bestArea = area
                        best = TryCast(ent, BlockReference)
                    End If
                End If
            Next
            Return best
        End Function
    End Class
End Namespace
