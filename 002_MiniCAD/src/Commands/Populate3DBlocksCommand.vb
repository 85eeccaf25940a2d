' Adds a 3D counterpart for each 2D block reference that carries a file path in its second
' attribute. The file is imported into a temporary document, and its model entities are lifted so
' the lowest Z is 0. They are then moved so the file's insertion base coincides with the 2D
' definition's base point. The result becomes a new, uniquely named block, inserted on 3D-WIRE
' with the 2D reference's point, scale and rotation. Activate runs the whole pass at once, reports
' inserted, skipped and failed counts, and finishes. FindCounterpart pairs 2D and 3D references
' using the same distance tolerance that decides skipping.
Imports System.IO
Imports System.Text
Imports MiniCAD.Entities
Imports MiniCAD.Drawing

Namespace MiniCAD.Commands

    ''' <summary>
    ''' Comando "Popola blocchi 3D": per ogni BlockReference non su layer 3D-WIRE che
    ''' contiene il percorso di un DWG 3D negli attributi, importa il corrispondente DWG 3D
    ''' come blocco e lo inserisce su layer 3D-WIRE nella stessa posizione/scala/rotazione.
    ''' </summary>
    Public Class Populate3DBlocksCommand
        Inherits CommandBase

        ''' <summary>
        ''' Compared case-insensitively throughout the class; being on this layer marks a reference
        ''' as 3D, both for skipping and for pairing.
        ''' </summary>
        Public Const Layer3D As String = "3D-WIRE"

        ''' <summary>
        ''' Maximum distance in world units between two insertion points for them to count as the
        ''' same place; (10, 10) and (10.3, 10.4) are exactly 0.5 apart and still match.
        ''' </summary>
        Private Const PosTolerance As Double = 0.5

        Public Sub New(canvas As DrawingCanvas)
            MyBase.New(canvas)
        End Sub

        Public Overrides Sub Activate()
            MyBase.Activate()

            Try
                ' No rectangle is passed, so candidates are gathered from the whole document.
                Dim candidates = FindCandidates(Document)
                If candidates.Count = 0 Then
                    MessageBox.Show(
                        Localization.Loc.T("Populate3DBlocksCommand_Msg_NoCandidates"),
                        Localization.Loc.T("Populate3DBlocksCommand_Title"),
                        MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Finish() : Return
                End If

                Dim stats As (Inserted As Integer, Skipped As Integer, Failed As Integer)
                ' The wait cursor is restored in Finally even if PopulateFor throws; the outer
                ' Catch then reports the error.
                Cursor.Current = Cursors.WaitCursor
                Try
                    stats = PopulateFor(candidates)
                    _canvas.InvalidateScene()
                Finally
                    Cursor.Current = Cursors.Default
                End Try

                ' The skipped and failed lines appear only when non-zero, TrimEnd drops the
                ' trailing line break, and any failure switches the icon to a warning.
                Dim report As New StringBuilder()
                report.AppendLine(Localization.Loc.T("Populate3DBlocksCommand_Msg_Inserted", stats.Inserted))
                If stats.Skipped > 0 Then report.AppendLine(Localization.Loc.T("Populate3DBlocksCommand_Msg_SkippedAlready", stats.Skipped))
                If stats.Failed > 0 Then report.AppendLine(Localization.Loc.T("Populate3DBlocksCommand_Msg_Failed", stats.Failed))
                MessageBox.Show(report.ToString().TrimEnd(), Localization.Loc.T("Populate3DBlocksCommand_Title"),
                    MessageBoxButtons.OK,
                    If(stats.Failed > 0, MessageBoxIcon.Warning, MessageBoxIcon.Information))

            Catch ex As Exception
                MessageBox.Show(Localization.Loc.T("Populate3DBlocksCommand_Msg_Error", ex.Message),
                    Localization.Loc.T("Populate3DBlocksCommand_Title"),
                    MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

            ' Reached after both success and error; the empty case has already finished and
            ' returned.
            Finish()
        End Sub

        ''' <summary>
        ''' Cerca BlockReference non su 3D-WIRE con il percorso del DWG 3D in Attributes(1).
        ''' </summary>
        Public Shared Function FindCandidates(
            document As DrawingDocument,
            Optional filterRect As RectangleF? = Nothing) As List(Of BlockReference)

            ' A reference qualifies if it is not on 3D-WIRE in any letter case and its second
            ' attribute (index 1) is not blank. With filterRect, only insertion points inside the
            ' rectangle count, and RectangleF.Contains excludes the right and bottom edges.
            Dim result As New List(Of BlockReference)()
            For Each ent In document.Entities
                Dim br = TryCast(ent, BlockReference)
                If br Is Nothing Then Continue For
                If String.Equals(br.Layer, Layer3D, StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim dwg3dPath = If(br.Attributes IsNot Nothing AndAlso br.Attributes.Length > 1,
                                   br.Attributes(1), String.Empty)
                If String.IsNullOrWhiteSpace(dwg3dPath) Then Continue For
                If filterRect IsNot Nothing AndAlso Not filterRect.Value.Contains(br.InsertionPoint) Then
                    Continue For
                End If
                result.Add(br)
            Next
            Return result
        End Function

        ''' <summary>
        ''' Per ogni BlockReference in targets: importa il DWG 3D e inserisce il blocco
        ''' su layer 3D-WIRE rispettandone posizione, scala e rotazione.
        ''' Saltando quelli che hanno già un 3D nella stessa posizione.
        ''' </summary>
        Public Function PopulateFor(
            targets As List(Of BlockReference)) As (Inserted As Integer, Skipped As Integer, Failed As Integer)

            ' Expects targets as produced by FindCandidates, because Attributes(1) is read below
            ' without a length check.
            Dim inserted As Integer = 0
            Dim skipped As Integer = 0
            Dim failed As Integer = 0

            ' Board already populated: skip targets that already have a 3D at same position
            Dim existing3DPos As New List(Of PointF)()
            For Each ent In Document.Entities
                If TypeOf ent Is BlockReference AndAlso
                   String.Equals(ent.Layer, Layer3D, StringComparison.OrdinalIgnoreCase) Then
                    existing3DPos.Add(DirectCast(ent, BlockReference).InsertionPoint)
                End If
            Next
            ' The layer is ensured once, before any 3D reference is added.
            Document.EnsureLayer(Layer3D)

            For Each br In targets
                Dim dwg3dPath = br.Attributes(1)

                ' Skipping is tested before the file is checked, so a missing file at an already
                ' populated spot counts as skipped, not failed.
                If Has3DAtPosition(existing3DPos, br.InsertionPoint) Then
                    skipped += 1
                ElseIf Not File.Exists(dwg3dPath) Then
                    failed += 1
                Else
                    Try
                        ' The 3D block is aligned to the 2D definition's base point; without a
                        ' definition, the 2D insertion point is used instead.
                        Dim base2D = If(br.Definition IsNot Nothing, br.Definition.BasePoint, br.InsertionPoint)
                        Dim def3D = Import3DBlock(dwg3dPath, base2D)
                        ' In this single-line If, both the failure count and Continue For run only
                        ' when the import returns Nothing.
                        If def3D Is Nothing Then failed += 1 : Continue For
                        Dim bref3d As New BlockReference(def3D.Name, br.InsertionPoint)
                        bref3d.ScaleX = br.ScaleX : bref3d.ScaleY = br.ScaleY
                        bref3d.RotationDeg = br.RotationDeg : bref3d.Definition = def3D
                        bref3d.Layer = Layer3D
                        Document.AddEntity(bref3d)
                        ' Recording the new position makes a later target at the same spot in this
                        ' same run count as skipped.
                        existing3DPos.Add(br.InsertionPoint)
                        inserted += 1
                    Catch
                        failed += 1
                    End Try
                End If
            Next

            Return (inserted, skipped, failed)
        End Function

        Public Overrides Sub OnMouseMove(e As MouseEventArgs, worldPt As PointF)
        End Sub

        Public Overrides Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF)
        End Sub

        Public Overrides Sub OnMouseUp(e As MouseEventArgs, worldPt As PointF)
        End Sub

        Public Overrides Sub OnKeyDown(e As KeyEventArgs)
            If e.KeyCode = Keys.Escape Then Cancel()
        End Sub

        Public Overrides Sub DrawPreview(g As Graphics, vp As Viewport)
        End Sub

        Private Shared Function Has3DAtPosition(
            positions As List(Of PointF),
            pt As PointF) As Boolean

            ' Linear scan using Euclidean distance, with an inclusive bound.
            For Each p In positions
                Dim dx As Double = pt.X - p.X
                Dim dy As Double = pt.Y - p.Y
                If Math.Sqrt(dx * dx + dy * dy) <= PosTolerance Then Return True
            Next
            Return False
        End Function

        Public Shared Function FindCounterpart(
            document As DrawingDocument,
            br As BlockReference) As BlockReference

            ' Returns the first other block reference, in document order, that falls on the
            ' opposite side of the 3D-WIRE test and whose insertion point lies within
            ' PosTolerance. Returns Nothing when there is none.
            Dim isLayer3D = String.Equals(br.Layer, Layer3D, StringComparison.OrdinalIgnoreCase)
            For Each ent In document.Entities
                If ent Is br Then Continue For
                Dim candidate = TryCast(ent, BlockReference)
                If candidate Is Nothing Then Continue For
                Dim candIsLayer3D = String.Equals(candidate.Layer, Layer3D, StringComparison.OrdinalIgnoreCase)
                If candIsLayer3D = isLayer3D Then Continue For
                Dim dx As Double = candidate.InsertionPoint.X - br.InsertionPoint.X
                Dim dy As Double = candidate.InsertionPoint.Y - br.InsertionPoint.Y
                If Math.Sqrt(dx * dx + dy * dy) <= PosTolerance Then Return candidate
            Next
            Return Nothing
        End Function

        ''' <summary>Importa un DWG 3D come blocco nel documento corrente.</summary>
        Private Function Import3DBlock(dwg3DPath As String, base2D As PointF) As BlockDefinition

            Dim imp3D As New DrawingDocument()
            Dim importer3D As New DXF.DwgImporter With {.Allow3DEntities = True}
            ' The file is read into a fresh document; a False result makes the caller count a
            ' failure.
            Dim imp3DOK As Boolean = importer3D.Import(dwg3DPath, imp3D, Nothing)
            If Not imp3DOK Then Return Nothing

            ' When the file's top-level entity list is empty, the entities of its *Model_Space
            ' block are used instead. With neither, no block is created.
            Dim modelEntities As List(Of EntityBase) = imp3D.Entities
            If modelEntities.Count = 0 Then
                For Each kv In imp3D.Blocks
                    If kv.Key.Equals("*Model_Space", StringComparison.OrdinalIgnoreCase) Then
                        modelEntities = kv.Value.Entities : Exit For
                    End If
                Next
            End If
            If modelEntities.Count = 0 Then Return Nothing

            ' The file's other definitions are copied so that nested references can resolve by
            ' name below. A name already in the document keeps the existing definition.
            For Each kv In imp3D.Blocks
                If Not kv.Key.Equals("*Model_Space", StringComparison.OrdinalIgnoreCase) AndAlso
                   Not kv.Key.StartsWith("*Paper_Space", StringComparison.OrdinalIgnoreCase) Then
                    If Not Document.Blocks.ContainsKey(kv.Key) Then
                        Document.AddBlock(kv.Value)
                    End If
                End If
            Next

            ' Z is normalised before the XY alignment. If the lowest Z found is -2.5, every entity
            ' is raised by 2.5 so the block rests on Z 0; offsets within 0.0001 are left alone.
            Dim minZ = CalcMinZ(modelEntities)
            If Math.Abs(minZ) > 0.0001 Then ShiftZ(modelEntities, -minZ)

            ' The XY offset moves the file's insertion base onto base2D. A base2D of (5, 3) and an
            ' insertion base of (1, 1) move every entity by (4, 2), which lets the new definition
            ' use base2D as its base point.
            Dim baseIn3D = imp3D.InsertionBase
            Dim dx As Double = base2D.X - baseIn3D.X
            Dim dy As Double = base2D.Y - baseIn3D.Y
            If Math.Abs(dx) > 0.001 OrElse Math.Abs(dy) > 0.001 Then
                For Each ent In modelEntities : ent.Move(dx, dy) : Next
            End If

            Dim defName = UniqueBlockName(Path.GetFileNameWithoutExtension(dwg3DPath))
            Dim def3D As New BlockDefinition(defName) With {.BasePoint = base2D}
            For Each ent In modelEntities
                ' Entities are cloned into the new definition. A cloned nested reference without a
                ' definition is resolved from the file's own blocks first, then from the current
                ' document, and stays unresolved if neither has the name.
                Dim clone = ent.Clone()
                If TypeOf clone Is BlockReference Then
                    Dim nestedBr = DirectCast(clone, BlockReference)
                    If nestedBr.Definition Is Nothing Then
                        Dim resolved3D As BlockDefinition = Nothing
                        Dim bname = nestedBr.BlockName
                        If imp3D.Blocks.ContainsKey(bname) Then
                            resolved3D = imp3D.Blocks(bname)
                        ElseIf Document.Blocks.ContainsKey(bname) Then
                            resolved3D = Document.Blocks(bname)
                        End If
                        If resolved3D IsNot Nothing Then nestedBr.Definition = resolved3D
                    End If
                End If
                def3D.AddEntity(clone)
            Next
            Document.AddBlock(def3D)
            Return def3D
        End Function

        ''' <summary>
        ''' Returns the lowest world Z reachable through nested references. insertZ is the
        ''' accumulated Z offset, and mirror is true when an odd number of MirrorZ references lie
        ''' above. Only insertion Z is applied to children, and circles and arcs contribute only
        ''' their centre Z. A child reference at Z 10 holding a line at Z 3 yields 13, or 7 under
        ''' MirrorZ. With nothing measurable, the result is 0.
        ''' </summary>
        Private Shared Function CalcMinZ(
            entities As List(Of EntityBase),
            Optional insertZ As Double = 0,
            Optional visited As HashSet(Of String) = Nothing,
            Optional mirror As Boolean = False) As Double

            Dim minV As Double = Double.MaxValue
            Dim mz As Double = If(mirror, -1, 1)
            For Each ent In entities
                If TypeOf ent Is LineEntity Then
                    Dim le = DirectCast(ent, LineEntity)
                    If mz * le.StartZ + insertZ < minV Then minV = mz * le.StartZ + insertZ
                    If mz * le.EndZ + insertZ < minV Then minV = mz * le.EndZ + insertZ
                ElseIf TypeOf ent Is CircleEntity Then
                    Dim lmin = mz * DirectCast(ent, CircleEntity).CenterZ + insertZ
                    If lmin < minV Then minV = lmin
                ElseIf TypeOf ent Is ArcEntity Then
                    Dim lmin = mz * DirectCast(ent, ArcEntity).CenterZ + insertZ
                    If lmin < minV Then minV = lmin
                ElseIf TypeOf ent Is PolylineEntity Then
                    For Each vz In DirectCast(ent, PolylineEntity).VertexZList
                        If mz * vz + insertZ < minV Then minV = mz * vz + insertZ
                    Next
                ElseIf TypeOf ent Is Wire3DEntity Then
                    For Each ed In DirectCast(ent, Wire3DEntity).Edges
                        If mz * ed.Z1 + insertZ < minV Then minV = mz * ed.Z1 + insertZ
                        If mz * ed.Z2 + insertZ < minV Then minV = mz * ed.Z2 + insertZ
                    Next
                ElseIf TypeOf ent Is BlockReference Then
                    Dim br = DirectCast(ent, BlockReference)
                    If br.Definition IsNot Nothing Then
                        Dim vis = If(visited, New HashSet(Of String)(StringComparer.OrdinalIgnoreCase))
                        ' The name set holds the definitions on the current nesting path, so
                        ' reference cycles end while repeated references at other heights are
                        ' still measured.
                        If vis.Add(br.Definition.Name) Then
                            Dim childZ = insertZ + mz * br.InsertionZ
                            Dim lMinChild = CalcMinZ(br.Definition.Entities, childZ, vis, mirror Xor br.MirrorZ)
                            vis.Remove(br.Definition.Name)
                            If lMinChild < minV Then minV = lMinChild
                        End If
                    End If
                End If
            Next
            Return If(minV = Double.MaxValue, 0, minV)
        End Function

        ''' <summary>
        ''' Adds deltaZ to every Z value in place and descends into referenced definitions, but
        ''' leaves a reference's own InsertionZ unchanged. Inside an odd number of mirrored
        ''' references the local shift is negated, so a world shift of +2.5 is applied as -2.5
        ''' locally and still raises the geometry by 2.5.
        ''' </summary>
        Private Shared Sub ShiftZ(
            entities As List(Of EntityBase),
            deltaZ As Double,
            Optional shifted As HashSet(Of String) = Nothing,
            Optional mirror As Boolean = False)

            Dim d = If(mirror, -deltaZ, deltaZ)
            If shifted Is Nothing Then shifted = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each ent In entities
                If TypeOf ent Is LineEntity Then
                    Dim le = DirectCast(ent, LineEntity) : le.StartZ += d : le.EndZ += d
                ElseIf TypeOf ent Is CircleEntity Then
                    DirectCast(ent, CircleEntity).CenterZ += d
                ElseIf TypeOf ent Is ArcEntity Then
                    DirectCast(ent, ArcEntity).CenterZ += d
                ElseIf TypeOf ent Is PolylineEntity Then
                    Dim pl = DirectCast(ent, PolylineEntity)
                    For i = 0 To pl.VertexZList.Count - 1 : pl.VertexZList(i) += d : Next
                ElseIf TypeOf ent Is Wire3DEntity Then
                    DirectCast(ent, Wire3DEntity).ShiftZ(d)
                ElseIf TypeOf ent Is BlockReference Then
                    Dim br = DirectCast(ent, BlockReference)
                    If br.Definition IsNot Nothing Then
                        ' The set is created once per top-level call and passed down, so each
                        ' definition is shifted only once.
                        Dim vis = If(shifted, New HashSet(Of String)(StringComparer.OrdinalIgnoreCase))
                        If vis.Add(br.Definition.Name) Then
                            ShiftZ(br.Definition.Entities, deltaZ, vis, mirror Xor br.MirrorZ)
                        End If
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' If "pump" and "pump_1" already exist, the result is "pump_2"; an unused base name is
        ''' returned unchanged.
        ''' </summary>
        Private Function UniqueBlockName(baseName As String) As String
            If Not Document.Blocks.ContainsKey(baseName) Then Return baseName
            Dim i = 1
            While Document.Blocks.ContainsKey(baseName & "_" & i.ToString()) : i += 1 : End While
            Return baseName & "_" & i.ToString()
        End Function

    End Class

End Namespace
