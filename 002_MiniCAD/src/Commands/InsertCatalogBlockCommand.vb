' Lets the user pick a catalog drawing, imports it as a new block definition and places references
' to it with two clicks. Activate opens a selector dialog, imports the chosen file into a
' temporary document and copies its nested blocks into the current document. It then builds a
' uniquely named block from clones of the imported entities and enters placement mode.
' OnMouseMove, OnMouseDown and OnKeyDown move _state from AlignBasePoint to DefineRotation, while
' DrawPreview draws the block under the cursor for the current state. After each insertion
' Activate is queued again, so every placement runs a new selection and creates a new block
' definition.
Imports System.Drawing.Drawing2D
Imports MiniCAD.DXF
Imports MiniCAD.Drawing
Imports MiniCAD.Entities
Imports MiniCAD.Forms
Imports MiniCAD.Localization

Namespace MiniCAD.Commands
    Public Class InsertCatalogBlockCommand
        Inherits CommandBase

        ''' <summary>
        ''' Steps of the command: None before a block is ready or after cancel, AlignBasePoint while
        ''' the base point follows the cursor, DefineRotation after the first click fixed the
        ''' insertion point.
        ''' </summary>
        Private Enum EState
            None
            AlignBasePoint
            DefineRotation
        End Enum

        ''' <summary>
        ''' Scale and rotation applied to the inserted reference; Activate resets them to 1, 1 and 0
        ''' for every new insertion.
        ''' </summary>
        Public Property ScaleX As Double = 1.0
        Public Property ScaleY As Double = 1.0
        Public Property RotationDeg As Double = 0.0

        ''' <summary>
        ''' Block definition built by Activate and cleared by Cancel; DrawPreview draws nothing
        ''' while it is Nothing.
        ''' </summary>
        Private _block As BlockDefinition = Nothing
        ''' <summary>
        ''' Path returned by the selector's SelectedDwg3DPath, stored in attribute 1 of the placed
        ''' reference; never Nothing.
        ''' </summary>
        Private _dwg3DPath As String = String.Empty
        Private _codice As String = String.Empty

        ''' <summary>
        ''' Last cursor position in world coordinates; during placement it is where the base point
        ''' is drawn, during rotation it sets the angle.
        ''' </summary>
        Private _currentPt As PointF

        ''' <summary>
        ''' Insertion point fixed by the first left click; rotation is measured around it.
        ''' </summary>
        Private _insertPt As PointF

        Private _state As EState = EState.None

        Public Sub New(canvas As Drawing.DrawingCanvas)
            MyBase.New(canvas)
        End Sub

        ''' <summary>
        ''' Every field is reset before the dialog opens, so a run after an earlier insertion or
        ''' cancel starts clean.
        ''' </summary>
        Public Overrides Sub Activate()
            MyBase.Activate()
            _state = EState.None
            _block = Nothing
            _dwg3DPath = String.Empty
            _codice = String.Empty
            ScaleX = 1.0
            ScaleY = 1.0
            RotationDeg = 0.0

            Try
                Dim dwgPath As String
                Dim dwg3DPath As String

                ' The setting only selects which dialog is shown; both branches yield a 2D path
                ' and an optional 3D path.
                If AppSettings.UseAsOfferte Then
                    ' Percorso OFFERTE: solo albero indentato rootato su AS_HOME
                    Using offerteSelector As New AsOfferteSelectorForm()
                        If offerteSelector.ShowDialog() <> DialogResult.OK OrElse
                           String.IsNullOrWhiteSpace(offerteSelector.SelectedDwgPath) Then
                            Cancel()
                            Exit Sub
                        End If
                        dwgPath = offerteSelector.SelectedDwgPath
                        dwg3DPath = offerteSelector.SelectedDwg3DPath
                    End Using
                Else
                    ' Percorso standard: CatalogoSelectorForm (ricerca full-text o due TreeView)
                    Using catalogoSelector As New CatalogoSelectorForm()
                        If catalogoSelector.ShowDialog() <> DialogResult.OK OrElse
                           String.IsNullOrWhiteSpace(catalogoSelector.SelectedDwgPath) Then
                            Cancel()
                            Exit Sub
                        End If
                        dwgPath = catalogoSelector.SelectedDwgPath
                        dwg3DPath = catalogoSelector.SelectedDwg3DPath
                    End Using
                End If
                ' The 3D path may be missing, so Nothing is stored as an empty string.
                _dwg3DPath = If(dwg3DPath, String.Empty)
                ' Checked after the dialog because the selector can return a path that is no
                ' longer on disk.
                If Not IO.File.Exists(dwgPath) Then
                    MessageBox.Show(
                        Loc.T("InsertCatalogBlockCommand_Msg_FileNotFound", dwgPath),
                        Loc.T("InsertCatalogBlockCommand_Title"),
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Exclamation)
                    Cancel()
                    Exit Sub
                End If

                Dim tmpDoc As New DrawingDocument()
                ' The file is read into a separate document so nothing reaches the current drawing
                ' unless the import succeeds. When Import returns False the command cancels
                ' without a message.
                Dim importer As New DwgImporter() With {.Allow3DEntities = True}
                If Not importer.Import(dwgPath, tmpDoc, Nothing) Then
                    Cancel()
                    Exit Sub
                End If

                ' Raccogliamo le entità di primo livello
                Dim entities = tmpDoc.Entities
                ' Some files keep their geometry only in the model space block record, so that
                ' block's entities are used when the top level list is empty.
                If entities.Count = 0 Then
                    For Each kvp In tmpDoc.Blocks
                        If kvp.Key.Equals("*Model_Space", StringComparison.OrdinalIgnoreCase) Then
                            entities = kvp.Value.Entities
                            Exit For
                        End If
                    Next
                End If
                If entities.Count = 0 Then
                    MessageBox.Show(
                        Loc.T("InsertCatalogBlockCommand_Msg_NoImportableEntities"),
                        Loc.T("InsertCatalogBlockCommand_Title"),
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Exclamation)
                    Cancel()
                    Exit Sub
                End If

                ' Porta nel documento corrente tutte le BLOCK_RECORDS dell'utensile
                ' che non esistono già, così che i riferimenti nidificati
                ' possano essere risolti.
                For Each kvp In tmpDoc.Blocks
                    ' Model and paper space are containers, not reusable blocks, so they are never
                    ' copied. A block whose name already exists in the document is left as it is
                    ' and the existing one is kept.
                    If kvp.Key.Equals("*Model_Space", StringComparison.OrdinalIgnoreCase) OrElse
                       kvp.Key.Equals("*Paper_Space", StringComparison.OrdinalIgnoreCase) Then Continue For
                    If Not Document.Blocks.ContainsKey(kvp.Key) Then
                        Document.AddBlock(kvp.Value)
                    End If
                Next

                ' Nome BLOCK_RECORD = codice articolo (senza prefisso archivio) + numero univoco
                _codice = DwgBlockImportHelper.StripArchivePrefix(
                    IO.Path.GetFileNameWithoutExtension(dwgPath))
                ' If the code is taken, a numeric suffix is added, so several insertions of the
                ' same article get separate definitions.
                Dim blockName As String = UniqueBlockName(_codice)

                ' Il punto base viene calcolato come punto in alto
                ' a sinistra dell'estensione della figura.
                Dim basePoint As PointF = CalcBoundingUpperLeft(entities)
                Dim bd As New BlockDefinition(blockName) With {.BasePoint = basePoint}

                ' Aggiunge le entità clonate al blocco
                For Each ent In entities
                    ' Entities are cloned so the block does not share objects with the temporary
                    ' document.
                    Dim clone As EntityBase = ent.Clone()
                    ' Aggancia la BlockDefinition originale ad ogni BlockReference
                    ' clonata, in modo da risolvere i riferimenti nidificati.
                    If TypeOf clone Is BlockReference Then
                        Dim innerBr As BlockReference = CType(clone, BlockReference)
                        ' Nested references without a definition are resolved by name, trying the
                        ' imported file's blocks first and the document's blocks second; if
                        ' neither has the name, the reference stays unresolved.
                        If innerBr.Definition Is Nothing Then
                            Dim innerName As String = innerBr.BlockName
                            If tmpDoc.Blocks.ContainsKey(innerName) Then
                                innerBr.Definition = tmpDoc.Blocks(innerName)
                            ElseIf Document.Blocks.ContainsKey(innerName) Then
                                innerBr.Definition = Document.Blocks(innerName)
                            End If
                        End If
                    End If
                    bd.AddEntity(clone)
                Next

                Document.AddBlock(bd)
                _block = bd

                ' The cursor starts at the centre of the visible area, so the preview shows before
                ' the mouse first moves.
                _currentPt = _canvas.Viewport.ScreenToWorld(_canvas.Width / 2.0, _canvas.Height / 2.0)

                _state = EState.AlignBasePoint
                ' The prompt gets the block name and the number of top level entities taken from
                ' the file.
                SetPrompt(Loc.T("InsertCatalogBlockCommand_Prompt_Insert", blockName, entities.Count))
                _canvas.InvalidateScene()

            Catch ex As Exception
                ' Any failure during selection or import is shown and ends the command, so no
                ' half-built state remains.
                MessageBox.Show(
                    Loc.T("InsertCatalogBlockCommand_Msg_Error", ex.Message),
                    Loc.T("InsertCatalogBlockCommand_Title"),
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error)
                Cancel()
            End Try
        End Sub

        Public Overrides Sub OnMouseMove(e As MouseEventArgs, worldPt As PointF)
            ' During placement only the cursor is tracked; the preview moves the block so its base
            ' point sits under it.
            If _state = EState.AlignBasePoint Then
                _currentPt = worldPt
                _canvas.Invalidate()
            ElseIf _state = EState.DefineRotation Then
                _currentPt = worldPt
                Dim dx As Double = worldPt.X - _insertPt.X
                Dim dy As Double = worldPt.Y - _insertPt.Y
                ' When the cursor is exactly on the insertion point the direction is undefined, so
                ' the previous rotation is kept rather than jumping to 0.
                If dx <> 0 OrElse dy <> 0 Then
                    ' Atan2 gives the angle of the cursor around the insertion point, converted to
                    ' degrees in the range -180 to 180.
                    Dim ang As Double = Math.Atan2(dy, dx) * 180.0 / Math.PI
                    If (Control.ModifierKeys And Keys.Shift) = Keys.Shift Then
                        ' With Shift held the angle snaps to the nearest multiple of 45, e.g. 52
                        ' degrees gives 52/45 = 1.16, rounded to 1, so 45.
                        ang = Math.Round(ang / 45.0) * 45.0
                    End If
                    RotationDeg = ang
                End If
                _canvas.Invalidate()
            End If
        End Sub

        Public Overrides Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF)
            ' Only the left button advances the command; other buttons are ignored in both states.
            If e.Button <> MouseButtons.Left Then Exit Sub

            If _state = EState.AlignBasePoint Then
                _insertPt = worldPt
                _currentPt = worldPt
                _state = EState.DefineRotation
                SetPrompt(Loc.T("InsertCatalogBlockCommand_Prompt_Rotate"))
                _canvas.Invalidate()
            ElseIf _state = EState.DefineRotation Then
                Try
                    ' The layer is ensured before the reference is assigned to it.
                    Document.EnsureLayer("2D-WIRE")
                    Dim br As New BlockReference(_block.Name, _insertPt)
                    br.ScaleX = ScaleX
                    br.ScaleY = ScaleY
                    br.RotationDeg = RotationDeg
                    ' The definition is set directly so the reference draws without a lookup by
                    ' name.
                    br.Definition = _block
                    br.Layer = "2D-WIRE"
                    br.Attributes(1) = _dwg3DPath
                    ' DetectLocale runs before the new reference is added, so it only searches
                    ' references that were already in the document.
                    br.Attributes(4) = DetectLocale(_insertPt)
                    BlockUniqueCode.EnsureCode(br, True)
                    Document.AddEntity(br)
                    _canvas.InvalidateScene()
                    ' Activate is posted to the canvas message queue instead of called here, so
                    ' the next selection dialog opens after this mouse handler has returned.
                    _canvas.BeginInvoke(New Action(Sub()
                                                       Activate()
                                                   End Sub))
                Catch ex As Exception
                    MessageBox.Show(
                        Loc.T("InsertCatalogBlockCommand_Msg_Error", ex.Message),
                        Loc.T("InsertCatalogBlockCommand_Title"),
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Error)
                    Cancel()
                End Try
            End If
        End Sub

        ''' <summary>
        ''' No action on release; both steps happen on mouse press.
        ''' </summary>
        Public Overrides Sub OnMouseUp(e As MouseEventArgs, worldPt As PointF)
        End Sub

        Public Overrides Sub OnKeyDown(e As KeyEventArgs)
            If e.KeyCode = Keys.Escape Then
                ' Escape in the rotation step only returns to placement and keeps the block and
                ' the current rotation; in any other state it cancels the command.
                If _state = EState.DefineRotation Then
                    _state = EState.AlignBasePoint
                    SetPrompt(Loc.T("InsertCatalogBlockCommand_Prompt_BackToPlacement"))
                    _canvas.Invalidate()
                Else
                    Cancel()
                End If
                Exit Sub
            End If

            If e.KeyCode = Keys.Add OrElse e.KeyCode = Keys.Oemplus Then
                ' Plus and minus change both scales together in steps of 0.1, clamped between 0.1
                ' and 100, so the scale never reaches zero or a negative value.
                ScaleX = Math.Min(ScaleX + 0.1, 100.0)
                ScaleY = Math.Min(ScaleY + 0.1, 100.0)
                _canvas.Invalidate()
            End If

            If e.KeyCode = Keys.Subtract OrElse e.KeyCode = Keys.OemMinus Then
                ScaleX = Math.Max(ScaleX - 0.1, 0.1)
                ScaleY = Math.Max(ScaleY - 0.1, 0.1)
                _canvas.Invalidate()
            End If
        End Sub

        Public Overrides Sub DrawPreview(g As Graphics, vp As Viewport)
            If _block Is Nothing Then Exit Sub

            ' In placement the stored world geometry is drawn shifted by the screen distance from
            ' the base point to the cursor; scale and rotation are not shown in this step.
            If _state = EState.AlignBasePoint Then
                ' Screen deltas from the block base point to the cursor position
                Dim baseScreen = vp.WorldToScreen(_block.BasePoint)
                Dim insertScreen = vp.WorldToScreen(_currentPt)
                Dim dxScreen As Single = insertScreen.X - baseScreen.X
                Dim dyScreen As Single = insertScreen.Y - baseScreen.Y

                Dim gs = g.Save()
                Try
                    g.TranslateTransform(dxScreen, dyScreen)
                    For Each ent In _block.Entities
                        ' A failing entity is skipped so that one bad entity does not stop the
                        ' rest of the preview.
                        Try
                            ent.Draw(g, vp)
                        Catch
                        End Try
                    Next
                Finally
                    g.Restore(gs)
                End Try

                ' The dotted frame is the block's extent moved by the same offset as the geometry,
                ' cursor minus base point. Min and Abs keep the rectangle valid when the viewport
                ' flips the Y axis.
                Dim bb = _block.GetBoundingBox()
                If bb.HasValue Then
                    Dim bounds = bb.Value
                    Dim p1 = vp.WorldToScreen(
                    CSng(_currentPt.X + bounds.Left - _block.BasePoint.X),
                    CSng(_currentPt.Y + bounds.Top - _block.BasePoint.Y))
                    Dim p2 = vp.WorldToScreen(
                    CSng(_currentPt.X + bounds.Right - _block.BasePoint.X),
                    CSng(_currentPt.Y + bounds.Bottom - _block.BasePoint.Y))
                    Dim sr As New RectangleF(
                    Math.Min(p1.X, p2.X), Math.Min(p1.Y, p2.Y),
                    Math.Abs(p2.X - p1.X), Math.Abs(p2.Y - p1.Y))
                    Using pen As New Pen(Color.Cyan, 1) With {.DashStyle = DashStyle.Dot}
                        g.DrawRectangle(pen, sr.X, sr.Y, sr.Width, sr.Height)
                    End Using
                End If

                Using pen As New Pen(Color.Cyan, 1)
                    Dim sz As Single = 12
                    g.DrawLine(pen, insertScreen.X - sz, insertScreen.Y, insertScreen.X + sz, insertScreen.Y)
                    g.DrawLine(pen, insertScreen.X, insertScreen.Y - sz, insertScreen.X, insertScreen.Y + sz)
                End Using

            ElseIf _state = EState.DefineRotation Then
                Try
                    ' In the rotation step the block is drawn at the fixed insertion point with
                    ' the live scale and rotation, as it will be placed.
                    _block.Draw(g, vp, _insertPt, ScaleX, ScaleY, RotationDeg, False, 0, False, False)
                Catch
                End Try

                ' A dashed line from the insertion point to the cursor shows the rotation handle,
                ' with a dot at the pivot and the angle to one decimal next to the cursor.
                Dim p1 = vp.WorldToScreen(_insertPt)
                Dim p2 = vp.WorldToScreen(_currentPt)
                Using pen As New Pen(Color.FromArgb(180, Color.Cyan), 1) With {.DashStyle = DashStyle.Dash}
                    g.DrawLine(pen, p1, p2)
                End Using

                Using pen As New Pen(Color.Cyan, 1)
                    Dim d As Single = 5
                    g.FillEllipse(Brushes.Cyan, p1.X - d / 2, p1.Y - d / 2, d, d)
                End Using

                Dim angTxt As String = String.Format("{0:0.0}°", RotationDeg)
                Using font As New Font("Segoe UI", 9)
                    g.DrawString(angTxt, font, Brushes.Yellow, p2.X + 10, p2.Y + 10)
                End Using
            End If
        End Sub

        Public Overrides Sub Cancel()
            ' The block definition stays in the document; only the command's reference to it is
            ' dropped. The canvas is invalidated so the preview disappears.
            _state = EState.None
            _block = Nothing
            _dwg3DPath = String.Empty
            _codice = String.Empty
            _canvas.Invalidate()
            MyBase.Cancel()
        End Sub

        ''' <summary>
        ''' Determina il locale della zona in cui ricade il punto inserito.
        ''' Itera sui block reference già presenti nel documento, trovando
        ''' il primo la cui polyline contiene il punto worldPt.
        ''' Restituisce il testo della TextEntity figlia del blocco (o il nome
        ''' del blocco); se nessun blocco contiene il punto, restituisce "".
        ''' </summary>
        Private Function DetectLocale(worldPt As PointF) As String
            For Each ent In Document.Entities
                Dim br = TryCast(ent, BlockReference)
                If br Is Nothing OrElse br.Definition Is Nothing Then Continue For
                Dim pl = br.Definition.Entities.OfType(Of PolylineEntity)().FirstOrDefault()
                If pl Is Nothing OrElse pl.Vertices.Count < 3 Then Continue For
                ' The zone polyline is moved only by insertion point minus base point, while the
                ' reference's scale and rotation are ignored. E.g. insertion (100, 50) and base
                ' (0, 10) give offset (100, 40).
                Dim offX As Single = br.InsertionPoint.X - br.Definition.BasePoint.X
                Dim offY As Single = br.InsertionPoint.Y - br.Definition.BasePoint.Y
                Dim wVerts As New List(Of PointF)()
                For Each v In pl.Vertices
                    wVerts.Add(New PointF(v.X + offX, v.Y + offY))
                Next
                If PointInPolygon(worldPt, wVerts) Then
                    ' Inizializza l'attributo Locale del nuovo blocco al testo
                    ' della TextEntity figlia; se non c'è testo, usa il nome
                    ' del blocco come fallback.
                    Dim childText = br.Definition.Entities.OfType(Of TextEntity)().FirstOrDefault()
                    ' The first matching reference in document order wins, even if zones overlap.
                    Return If(childText IsNot Nothing AndAlso Not String.IsNullOrEmpty(childText.TextContent),
                          childText.TextContent, br.BlockName)
                End If
            Next
            Return ""
        End Function

        ''' <summary>
        ''' Ray casting test: each polygon edge that crosses the horizontal line through the point
        ''' to its right flips the result, so an odd number of crossings means inside. For the
        ''' square (0,0) (10,0) (10,10) (0,10) and point (5,5), only the edge at x=10 counts, so the
        ''' result is True.
        ''' </summary>
        Private Shared Function PointInPolygon(pt As PointF, polygon As List(Of PointF)) As Boolean
            Dim n = polygon.Count
            If n < 3 Then Return False
            Dim inside = False
            Dim j = n - 1
            For i = 0 To n - 1
                Dim yi = polygon(i).Y, yj = polygon(j).Y
                Dim xi = polygon(i).X, xj = polygon(j).X
                ' The first test ensures yi and yj lie on opposite sides of pt.Y, so they differ
                ' and the division after AndAlso never divides by zero. The edge from the last
                ' vertex to the first closes the polygon.
                If ((yi > pt.Y) <> (yj > pt.Y)) AndAlso
               (pt.X < (xj - xi) * (pt.Y - yi) / (yj - yi) + xi) Then
                    inside = Not inside
                End If
                j = i
            Next
            Return inside
        End Function

        ''' <summary>
        ''' Returns the base name when it is free, otherwise the first free suffix; e.g. if "ABC"
        ''' and "ABC_1" exist, the result is "ABC_2".
        ''' </summary>
        Private Function UniqueBlockName(baseName As String) As String
            If Not Document.Blocks.ContainsKey(baseName) Then Return baseName
            Dim n As Integer = 1
            While Document.Blocks.ContainsKey(baseName & "_" & n.ToString())
                n += 1
            End While
            Return baseName & "_" & n.ToString()
        End Function

        ''' <summary>
        ''' Calcola il punto superiore sinistro della bounding box della figura.
        ''' Itera sulle entità di primo livello di tipo LINE, CIRCLE, ARC e
        ''' LWPOLYLINE e ne raccoglie l'estensione complessiva; restituisce
        ''' (xMin, yMax) come punto in alto a sinistra.
        ''' </summary>
        Private Shared Function CalcBoundingUpperLeft(entities As List(Of EntityBase)) As PointF
            ' Only lines, circles, arcs and lightweight polylines count, so text, nested blocks
            ' and other entities do not move the base point.
            Dim bb As RectangleF? = Nothing
            For Each ent In entities
                Select Case ent.EntityType()
                    Case "LINE", "CIRCLE", "ARC", "LWPOLYLINE"
                        bb = EntityBase.UnionBounds(bb, ent.GetBoundingBox())
                End Select
            Next
            If bb.HasValue Then
                ' The rectangle's Y is its lowest value, so adding the height gives the top edge.
                ' E.g. X=10, Y=5, height 8 gives (10, 13).
                Return New PointF(bb.Value.X, bb.Value.Y + bb.Value.Height)
            End If
            ' If none of the counted types is present, the base point falls back to the origin.
            Return New PointF(0, 0)
        End Function

    End Class
End Namespace
