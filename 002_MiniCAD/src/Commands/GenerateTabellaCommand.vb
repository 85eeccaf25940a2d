' Turns a rectangular pick on the canvas into a quantity table that is placed as a block. A
' mouse-driven state machine in _phase runs through two corner clicks and a placement click. On
' the second click, CollectItems gathers the block references inside the rectangle and gives each
' one a locale and a position label. EnrichFromDatabase then fills technical fields from SQL or
' from an API client, and TabellaGeneratorForm turns the items into rows and columns.
' BuildTableBlock lays those rows out as lines and texts in a new BlockDefinition, which
' DrawPreview moves with the cursor until PlaceTable inserts a reference to it. Activate and
' Cancel both reset _phase and _tableBlock, so any abort returns to waiting for the first corner.
Imports System.Drawing.Drawing2D
Imports System.Text.RegularExpressions
Imports MiniCAD.Drawing
Imports MiniCAD.Entities
Imports MiniCAD.Forms

Imports MiniCADLicensing
Imports MiniCAD.Licensing

Namespace MiniCAD.Commands

    '''-----------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Genera Tabella – steps:
    '''   1. Standard SelectionRect to scan blocks & build inventory
    '''   2. TabellaGeneratorForm to configure table
    '''   3. Click to place the generated table as a block
    '''   4. Block at the clicked point, on the "Layout" layer
    ''' </summary>
    Public Class GenerateTabellaCommand
        Inherits CommandBase

        ''' <summary>
        ''' Step of the command: 0 waits for the first corner, 1 for the second corner (with the
        ''' rectangle preview), and 2 for the placement click, with the built table following the
        ''' cursor.
        ''' </summary>
        Private _phase As Integer = 0
        ''' <summary>
        ''' First selection corner in world coordinates, set in phase 0 and read by MakeRect and by
        ''' the phase 1 preview.
        ''' </summary>
        Private _corner1 As PointF
        ''' <summary>
        ''' Latest cursor position in world coordinates; it is the opposite corner of the preview
        ''' rectangle in phase 1 and the preview placement point in phase 2.
        ''' </summary>
        Private _currentPt As PointF
        ''' <summary>
        ''' Table definition built at the end of phase 1; it must be non-null for phase 2 drawing
        ''' and for PlaceTable.
        ''' </summary>
        Private _tableBlock As BlockDefinition = Nothing

        ''' <summary>
        ''' Row kinds used in the layout plan of BuildTableBlock; each kind draws a different set of
        ''' lines and texts.
        ''' </summary>
        Private Const KIND_COLHDR As Integer = 0
        Private Const KIND_LOCALE As Integer = 1
        Private Const KIND_SEP As Integer = 2
        Private Const KIND_DATA As Integer = 3
        Private Const KIND_TOTALS As Integer = 4

        ''' <summary>
        ''' A locale block reduced to its display name and its outline in world coordinates, used
        ''' for point-in-polygon tests.
        ''' </summary>
        Private Class LocaleInfo
            Public Property Name As String = ""
            Public Property WorldVertices As New List(Of PointF)()
        End Class

        ''' <summary>
        ''' Fields for one model, all kept as strings; fields that are never set stay empty rather
        ''' than null.
        ''' </summary>
        Private Class DbArticoloInfo
            Public Property Descrizione As String = ""
            Public Property DbItaliano As String = ""
            Public Property KWGas As String = ""
            Public Property KWatt As String = ""
            Public Property DimL As String = ""
            Public Property DimH As String = ""
            Public Property DimP As String = ""
            Public Property Peso As String = ""
        End Class

        ''' <summary>
        ''' One row of the vertical layout plan: its kind, the source row for locale and data kinds,
        ''' and its height in world units. Kind defaults to KIND_DATA.
        ''' </summary>
        Private Class TableRowEntry
            Public Property Kind As Integer = 3
            Public Property Row As TabellaRowData = Nothing
            Public Property H As Double = 0
        End Class

        Public Sub New(canvas As Drawing.DrawingCanvas)
            MyBase.New(canvas)
        End Sub

        ''' <summary>
        ''' Each activation starts fresh at the first-corner prompt, with no table left over from a
        ''' previous run.
        ''' </summary>
        Public Overrides Sub Activate()
            MyBase.Activate()
            _phase = 0
            _tableBlock = Nothing
            SetPrompt(Localization.Loc.T("GenerateTabellaCommand_Prompt_FirstCorner"))
        End Sub

        Public Overrides Sub OnMouseDown(e As Windows.Forms.MouseEventArgs, worldPt As PointF)
            ' Only left clicks advance the phases; other buttons are ignored rather than
            ' cancelling.
            If e.Button <> Windows.Forms.MouseButtons.Left Then Return

            Select Case _phase

                ' The first click only records the corner; nothing is selected until the second
                ' click.
                Case 0
                    _corner1 = worldPt
                    _currentPt = worldPt
                    _phase = 1
                    SetPrompt(Localization.Loc.T("GenerateTabellaCommand_Prompt_SecondCorner"))
                    _canvas.Invalidate()

                Case 1

                    ' MakeRect normalizes the corners, so the two clicks may be made in any
                    ' direction.
                    Dim selRect As RectangleF = MakeRect(_corner1, worldPt)
                    Dim items As List(Of TabellaItemInfo) = CollectItems(selRect)

                    ' With nothing selected, the command is cancelled before any lookup or dialog,
                    ' so no database or API call is made.
                    If items.Count = 0 Then
                        Windows.Forms.MessageBox.Show(
                            Localization.Loc.T("GenerateTabellaCommand_Msg_NoBlocksFound"),
                            Localization.Loc.T("GenerateTabellaCommand_Caption_Tabella"),
                            Windows.Forms.MessageBoxButtons.OK,
                            Windows.Forms.MessageBoxIcon.Information)
                        Cancel()
                        Return
                    End If

                    ' Enrichment runs before the dialog, so the form receives items whose
                    ' descriptions and dimensions are already filled where a match was found.
                    EnrichFromDatabase(items)

                    Dim owner As Windows.Forms.Form = _canvas.FindForm()
                    Using dlg As New TabellaGeneratorForm(items)
                        ' Closing the dialog any way other than OK, or getting no rows back,
                        ' cancels the whole command and discards the selection.
                        If dlg.ShowDialog(owner) <> Windows.Forms.DialogResult.OK _
                               OrElse dlg.OutputRows Is Nothing _
                               OrElse dlg.OutputRows.Count = 0 Then
                            Cancel()
                            Return
                        End If
                        _tableBlock = BuildTableBlock(dlg.OutputRows, dlg.OutputColumns,
                                                      dlg.RowHeightWorld, dlg.TextHeightWorld)
                    End Using

                    ' BuildTableBlock returns Nothing when there are no rows or no columns, and
                    ' that also ends the command.
                    If _tableBlock Is Nothing Then
                        Cancel()
                        Return
                    End If

                    ' ── Phase 2: table ready, waiting for placement click ────────────────
                    _phase = 2
                    ' Starting the preview at the click point keeps the table under the cursor
                    ' before the mouse next moves.
                    _currentPt = worldPt
                    SetPrompt(Localization.Loc.T("GenerateTabellaCommand_Prompt_PlaceTable"))
                    _canvas.Invalidate()

                Case 2
                    ' The third click finalizes; PlaceTable calls Finish, so no further phase
                    ' follows.
                    PlaceTable(worldPt)

            End Select
        End Sub

        Public Overrides Sub OnMouseMove(e As Windows.Forms.MouseEventArgs, worldPt As PointF)
            ' The position is tracked in every phase, but a repaint is requested only when there
            ' is a preview to redraw.
            _currentPt = worldPt
            If _phase >= 1 Then _canvas.Invalidate()
        End Sub

        Public Overrides Sub OnMouseUp(e As Windows.Forms.MouseEventArgs, worldPt As PointF)
        End Sub

        Public Overrides Sub OnKeyDown(e As Windows.Forms.KeyEventArgs)
            ' Escape aborts from any phase through Cancel.
            If e.KeyCode = Windows.Forms.Keys.Escape Then Cancel()
        End Sub

        Public Overrides Sub Cancel()
            ' Clearing the phase and the table before MyBase.Cancel means a stale table is never
            ' drawn or placed; a definition that BuildTableBlock already added to the document
            ' stays in Document.Blocks.
            _phase = 0
            _tableBlock = Nothing
            _canvas.Invalidate()
            MyBase.Cancel()
        End Sub

        Public Overrides Sub DrawPreview(g As Graphics, vp As Viewport)
            Select Case _phase
                Case 1
                    ' The selection rectangle is drawn in screen coordinates and normalized the
                    ' same way as MakeRect, so dragging left or up still gives a positive size.
                    Dim s1 As PointF = vp.WorldToScreen(_corner1)
                    Dim s2 As PointF = vp.WorldToScreen(_currentPt)
                    Dim rect As New RectangleF(
                Math.Min(s1.X, s2.X), Math.Min(s1.Y, s2.Y),
                Math.Abs(s2.X - s1.X), Math.Abs(s2.Y - s1.Y))
                    ' A mostly transparent fill (alpha 30) keeps the drawing underneath visible.
                    Using sb As New SolidBrush(Color.FromArgb(30, 0, 200, 255))
                        g.FillRectangle(sb, rect)
                    End Using
                    Using pen As New Pen(Color.Cyan, 1) With {.DashStyle = System.Drawing.Drawing2D.DashStyle.Dash}
                        g.DrawRectangle(pen, rect.X, rect.Y, rect.Width, rect.Height)
                    End Using

                Case 2
                    If _tableBlock Is Nothing Then Return
                    ' Entities are drawn at their block coordinates, and the whole graphics
                    ' context is shifted by the screen distance from the block base point to the
                    ' cursor; the base point, which is the table's top-left corner, therefore
                    ' follows the mouse.
                    Dim baseScr As PointF = vp.WorldToScreen(_tableBlock.BasePoint)
                    Dim mouseScr As PointF = vp.WorldToScreen(_currentPt)
                    Dim dx As Single = mouseScr.X - baseScr.X
                    Dim dy As Single = mouseScr.Y - baseScr.Y

                    ' Saving the state and restoring it in Finally stops the translation from
                    ' leaking into the crosshair or into later drawing, even if something throws.
                    Dim sav = g.Save()
                    Try
                        g.TranslateTransform(dx, dy)
                        For Each ent As EntityBase In _tableBlock.Entities
                            ' Each entity is drawn on its own, and one that throws is skipped so
                            ' the rest of the preview still appears.
                            Try : ent.Draw(g, vp) : Catch : End Try
                        Next
                    Finally
                        g.Restore(sav)
                    End Try

                    ' A 24-pixel crosshair marks the exact placement point.
                    Using pen As New Pen(Color.Cyan, 1)
                        g.DrawLine(pen, mouseScr.X - 12, mouseScr.Y, mouseScr.X + 12, mouseScr.Y)
                        g.DrawLine(pen, mouseScr.X, mouseScr.Y - 12, mouseScr.X, mouseScr.Y + 12)
                    End Using
            End Select
        End Sub

        ''' <summary>
        ''' Collects every block reference on the Locali layer whose definition holds a polyline,
        ''' and converts that polyline to world coordinates. Vertices are shifted only by the
        ''' insertion point minus the base point: with base (0,0) and insertion (100,50), vertex
        ''' (10,0) becomes (110,50).
        ''' </summary>
        Private Shared Function BuildLocaleList(doc As DrawingDocument) As List(Of LocaleInfo)
            Dim locales As New List(Of LocaleInfo)()
            For Each ent As EntityBase In doc.Entities
                Dim br As BlockReference = TryCast(ent, BlockReference)
                If br Is Nothing OrElse br.Definition Is Nothing Then Continue For
                If Not IsLocaleBlock(br) Then Continue For
                ' Only the first polyline of the definition is taken as the outline; blocks
                ' without one, or whose first polyline has fewer than three vertices, are skipped.
                Dim poly As PolylineEntity = br.Definition.Entities.OfType(Of PolylineEntity)().FirstOrDefault()
                If poly Is Nothing OrElse poly.Vertices.Count < 3 Then Continue For
                Dim ox As Single = br.InsertionPoint.X - br.Definition.BasePoint.X
                Dim oy As Single = br.InsertionPoint.Y - br.Definition.BasePoint.Y
                Dim worldVerts As New List(Of PointF)()
                For Each v As PointF In poly.Vertices
                    worldVerts.Add(New PointF(v.X + ox, v.Y + oy))
                Next
                ' The name comes from the first text entity only; if that text is empty, the block
                ' name is used rather than a later text.
                Dim firstText As TextEntity = br.Definition.Entities.OfType(Of TextEntity)().FirstOrDefault()
                Dim localeName As String = If(firstText IsNot Nothing AndAlso Not String.IsNullOrEmpty(firstText.TextContent),
                                              firstText.TextContent, br.BlockName)
                locales.Add(New LocaleInfo With {.Name = localeName, .WorldVertices = worldVerts})
            Next
            Return locales
        End Function

        ''' <summary>
        ''' Even-odd ray casting: each edge that straddles the point's Y and crosses to the right of
        ''' it toggles inside. For the square (0,0),(10,0),(10,10),(0,10) and the point (5,5), only
        ''' the right edge's crossing at x=10 lies right of 5, so the result is True.
        ''' </summary>
        Private Shared Function PointInPolygon(pt As PointF, polygon As List(Of PointF)) As Boolean
            Dim n As Integer = polygon.Count : If n < 3 Then Return False
            Dim inside As Boolean = False
            Dim j As Integer = n - 1
            For i As Integer = 0 To n - 1
                ' The straddle test comes first and AndAlso short-circuits, so the division never
                ' runs with two equal Y values.
                If (polygon(i).Y > pt.Y) <> (polygon(j).Y > pt.Y) _
                   AndAlso pt.X < (polygon(j).X - polygon(i).X) * (pt.Y - polygon(i).Y) _
                               / (polygon(j).Y - polygon(i).Y) + polygon(i).X Then inside = Not inside
                ' j trails i, so the pairs (j, i) cover every edge, including the closing edge
                ' from the last vertex back to the first.
                j = i
            Next
            Return inside
        End Function

        ''' <summary>
        ''' Returns the content of the text nearest to the insertion point, or an empty string when
        ''' no text lies closer than 5000 world units; on ties the first text found is kept.
        ''' </summary>
        Private Shared Function FindPositionLabel(blockPt As PointF, texts As List(Of TextEntity)) As String
            Dim nearest As TextEntity = Nothing : Dim minDist As Double = 5000.0
            For Each t As TextEntity In texts
                Dim d As Double = Math.Sqrt((t.InsertionPoint.X - blockPt.X) ^ 2 + (t.InsertionPoint.Y - blockPt.Y) ^ 2)
                If d < minDist Then minDist = d : nearest = t
            Next
            Return If(nearest Is Nothing, "", nearest.TextContent)
        End Function

        ''' <summary>
        ''' Builds one item per block reference that lies inside the rectangle, is not a locale
        ''' block, and sits on the 2D-WIRE layer (compared case-insensitively). Locales and
        ''' non-empty texts are gathered once up front, and every block reuses them.
        ''' </summary>
        Private Function CollectItems(selRect As RectangleF) As List(Of TabellaItemInfo)
            Dim locales As List(Of LocaleInfo) = BuildLocaleList(Document)
            Dim allTexts As New List(Of TextEntity)()
            For Each ent As EntityBase In Document.Entities
                Dim t As TextEntity = TryCast(ent, TextEntity)
                If t IsNot Nothing AndAlso Not String.IsNullOrEmpty(t.TextContent) Then
                    allTexts.Add(t)
                End If
            Next
            Dim results As New List(Of TabellaItemInfo)()
            For Each ent As EntityBase In Document.Entities
                Dim br As BlockReference = TryCast(ent, BlockReference)
                ' RectangleF.Contains excludes the right and bottom edges. A block exactly on
                ' those edges is not selected, and neither is any block when both clicks share an
                ' X or a Y.
                If br Is Nothing OrElse Not selRect.Contains(br.InsertionPoint) OrElse
                   IsLocaleBlock(br) OrElse
                   Not String.Equals(br.Layer, "2D-WIRE", StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If
                Dim item As New TabellaItemInfo()
                item.InsertionPoint = br.InsertionPoint
                item.IsLocale = False
                ' The model is the block name with a trailing underscore-and-number suffix
                ' removed, so FRY_12 and FRY_3 count as the same model FRY.
                item.Modello = GetBaseBlockName(br.BlockName)
                Dim attT As String = ""
                ' Attribute 4, when present and non-empty, takes precedence over the geometric
                ' locale lookup.
                If br.Attributes IsNot Nothing AndAlso br.Attributes.Length > 4 Then attT = If(br.Attributes(4), "")
                If String.IsNullOrEmpty(attT) Then
                    ' When outlines overlap, the first containing locale in document order wins.
                    For Each loc As LocaleInfo In locales
                        If PointInPolygon(br.InsertionPoint, loc.WorldVertices) Then attT = loc.Name : Exit For
                    Next
                End If
                ' Blocks with neither an attribute nor a containing locale are grouped under the
                ' label from GenerateTabellaCommand_Label_Orfani.
                item.LocaleName = If(String.IsNullOrEmpty(attT), Localization.Loc.T("GenerateTabellaCommand_Label_Orfani"), attT)
                Dim attP As String = ""
                ' The position follows the same pattern: attribute 3 first, then the nearest text.
                If br.Attributes IsNot Nothing AndAlso br.Attributes.Length > 3 Then attP = If(br.Attributes(3), "")
                If String.IsNullOrEmpty(attP) Then attP = FindPositionLabel(br.InsertionPoint, allTexts)
                item.Posizione = attP
                results.Add(item)
            Next
            Return results
        End Function

        Private Shared Function IsLocaleBlock(br As BlockReference) As Boolean
            ' Locale blocks are recognized by layer name alone, compared case-insensitively.
            Return String.Equals(br.Layer, "Locali", StringComparison.OrdinalIgnoreCase)
        End Function
        Private Shared Function GetBaseBlockName(name As String) As String
            ' The $ anchor strips only a final _digits group: A_1_2 becomes A_1, and a name
            ' without such a suffix comes back unchanged.
            Return Regex.Replace(name, "_\d+$", "")
        End Function
        Private Shared Function StripB2DPrefix(name As String) As String
            ' The B2D_ prefix is removed only from the code sent to the database or API;
            ' item.Modello keeps it.
            Return If(name.StartsWith("B2D_", StringComparison.OrdinalIgnoreCase), name.Substring(4), name)
        End Function
        ''' <summary>
        ''' Builds a normalized rectangle from two opposite corners, with non-negative width and
        ''' height whatever the click order.
        ''' </summary>
        Private Shared Function MakeRect(p1 As PointF, p2 As PointF) As RectangleF
            Return New RectangleF(Math.Min(p1.X, p2.X), Math.Min(p1.Y, p2.Y),
                                   Math.Abs(p2.X - p1.X), Math.Abs(p2.Y - p1.Y))
        End Function

        ''' <summary>
        ''' Fills data fields on each non-locale item, querying once per distinct model
        ''' (case-insensitive). The source is the API client when UseAsOfferte and AsOfferteUsesApi
        ''' are both on; otherwise it is a SQL connection whose string depends on UseAsOfferte.
        ''' Results are gathered into lookup first and copied onto the items only at the end.
        ''' </summary>
        Private Shared Sub EnrichFromDatabase(items As List(Of TabellaItemInfo))
            Dim useAsOfferte As Boolean = AppSettings.UseAsOfferte
            Dim useApi As Boolean = useAsOfferte AndAlso AppSettings.AsOfferteUsesApi
            Dim codes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each item As TabellaItemInfo In items
                If Not item.IsLocale Then codes.Add(item.Modello)
            Next
            ' When there is nothing to query, no connection or API call is attempted.
            If codes.Count = 0 Then Return
            Dim lookup As New Dictionary(Of String, DbArticoloInfo)(StringComparer.OrdinalIgnoreCase)
            If useApi Then
                Dim apiBase As String = AppSettings.AsOfferteApiBaseUrl
                ' A missing base URL skips enrichment, and the items keep their current fields.
                If String.IsNullOrWhiteSpace(apiBase) Then Return
                Try
                    Dim payload As MiniCADLicensing.LicensePayload = LicenseGate.CurrentLicense
                    For Each code As String In codes
                        Dim cleanCode As String = StripB2DPrefix(code)
                        ' Lookups use the stripped code, but results are stored under the original
                        ' Modello, so the final loop can match items directly.
                        Dim row = AcadSelectorApiClient.GetArticoloByModello(
                            apiBase, payload.ApiKey, payload.TableName, payload.CodiceCliente, cleanCode)
                        If row Is Nothing Then Continue For
                        ' Descrizione and DbItaliano both take DbItaliano here, and KWGas is
                        ' filled from KCal.
                        lookup(code) = New DbArticoloInfo With {
                            .Descrizione = row.DbItaliano,
                            .DbItaliano = row.DbItaliano,
                            .DimL = row.Larghezza,
                            .DimP = row.Profondita,
                            .DimH = row.Altezza,
                            .KWatt = row.KWatt,
                            .KWGas = row.KCal,
                            .Peso = row.Peso
                        }
                    Next
                Catch
                    ' Any exception returns before the copy loop, so no item is enriched,
                    ' including items whose codes were already fetched.
                    Return
                End Try
            Else
                Dim connStr As String = If(useAsOfferte, AppSettings.AsOfferteConnectionString, AppSettings.DatabaseConnectionString)
                If String.IsNullOrWhiteSpace(connStr) Then Return
                Try
                    ' One connection is opened and reused for all codes. QueryArticolo catches its
                    ' own errors, so a single failing code is just skipped, while a failure
                    ' opening the connection ends enrichment for every item.
                    Using conn As New SqlClient.SqlConnection(connStr)
                        conn.Open()
                        For Each code As String In codes
                            Dim cleanCode As String = StripB2DPrefix(code)
                            Dim row As DbArticoloInfo = QueryArticolo(conn, cleanCode, useAsOfferte)
                            If row Is Nothing Then Continue For
                            lookup(code) = row
                        Next
                    End Using
                Catch
                    Return
                End Try
            End If
            ' Items whose model had no match keep whatever values they already had.
            For Each item As TabellaItemInfo In items
                If item.IsLocale Then Continue For
                Dim db As DbArticoloInfo = Nothing
                If Not lookup.TryGetValue(item.Modello, db) Then Continue For
                item.Descrizione = db.Descrizione
                item.DbItaliano = db.DbItaliano
                item.KWGas = db.KWGas
                item.KWatt = db.KWatt
                item.DimL = db.DimL
                item.DimH = db.DimH
                item.DimP = db.DimP
                item.Peso = db.Peso
            Next
        End Sub

        ''' <summary>
        ''' Reads a column by name, case-insensitively, and returns its trimmed text; it returns an
        ''' empty string when the column is absent or holds DBNull. Because it looks columns up by
        ''' name, the same helper serves both query shapes.
        ''' </summary>
        Private Shared Function SafeField(rdr As SqlClient.SqlDataReader, name As String) As String
            For i As Integer = 0 To rdr.FieldCount - 1
                If String.Equals(rdr.GetName(i), name, StringComparison.OrdinalIgnoreCase) Then
                    Dim v As Object = rdr(i)
                    Return If(v Is Nothing OrElse IsDBNull(v), "", v.ToString().Trim())
                End If
            Next
            Return ""
        End Function

        ''' <summary>
        ''' Fetches one article by code from one of two schemas, chosen by useAsOfferte. Every
        ''' column is cast to nvarchar and coalesced to an empty string, so all values arrive as
        ''' text, and TOP 1 takes the first row when the code matches several. Returns Nothing when
        ''' there is no match or any error occurs.
        ''' </summary>
        Private Shared Function QueryArticolo(conn As SqlClient.SqlConnection,
                                               codice As String, useAsOfferte As Boolean) As DbArticoloInfo
            Try
                If useAsOfferte Then
                    ' The Profondità column is aliased without the accent so that it matches the
                    ' name passed to SafeField.
                    Using cmd As New SqlClient.SqlCommand(
                "SELECT TOP 1 " &
                "COALESCE(CAST(Larghezza  AS nvarchar(20)), '') AS Larghezza, " &
                "COALESCE(CAST(Profondità AS nvarchar(20)), '') AS Profondita, " &
                "COALESCE(CAST(Altezza    AS nvarchar(20)), '') AS Altezza, " &
                "COALESCE(CAST(KWatt      AS nvarchar(20)), '') AS KWatt, " &
                "COALESCE(CAST(KCal       AS nvarchar(20)), '') AS KCal, " &
                "COALESCE(CAST(Peso       AS nvarchar(20)), '') AS Peso, " &
                "COALESCE(db_Italiano,    '')                 AS db_Italiano " &
                "FROM Articoli WHERE Modello = @code", conn)
                        ' The code is passed as a parameter rather than concatenated into the SQL
                        ' text.
                        cmd.Parameters.AddWithValue("@code", codice)
                        Using rdr As SqlClient.SqlDataReader = cmd.ExecuteReader()
                            If rdr.Read() Then
                                Return New DbArticoloInfo With {
                            .Descrizione = SafeField(rdr, "db_Italiano"),
                            .DbItaliano = SafeField(rdr, "db_Italiano"),
                            .DimL = SafeField(rdr, "Larghezza"),
                            .DimP = SafeField(rdr, "Profondita"),
                            .DimH = SafeField(rdr, "Altezza"),
                            .KWatt = SafeField(rdr, "KWatt"),
                            .KWGas = SafeField(rdr, "KCal"),
                            .Peso = SafeField(rdr, "Peso")
                        }
                            End If
                        End Using
                    End Using
                Else
                    ' Only active articles that have a description row are matched, because the
                    ' inner join drops articles without one.
                    Using cmd As New SqlClient.SqlCommand(
                "SELECT TOP 1 " &
                "COALESCE(CAST(a.DimL AS nvarchar(20)), '') AS DimL, " &
                "COALESCE(CAST(a.DimH AS nvarchar(20)), '') AS DimH, " &
                "COALESCE(CAST(a.DimP AS nvarchar(20)), '') AS DimP, " &
                "COALESCE(CAST(a.ConsumoWatt AS nvarchar(20)), '') AS ConsumoWatt, " &
                "COALESCE(CAST(a.Peso AS nvarchar(20)), '') AS Peso, " &
                "COALESCE(ad.DescCorta, '') AS DescCorta " &
                "FROM Articoli a INNER JOIN ArticoliDescrizioni ad ON a.ArticoloID = ad.ArticoloID " &
                "WHERE a.Attivo = 1 AND a.Codice = @code", conn)
                        cmd.Parameters.AddWithValue("@code", codice)
                        Using rdr As SqlClient.SqlDataReader = cmd.ExecuteReader()
                            If rdr.Read() Then
                                ' This query returns no gas column, so KWGas stays empty and adds
                                ' nothing to the table total.
                                Return New DbArticoloInfo With {
                            .Descrizione = SafeField(rdr, "DescCorta"),
                            .DbItaliano = SafeField(rdr, "DescCorta"),
                            .KWatt = SafeField(rdr, "ConsumoWatt"),
                            .DimL = SafeField(rdr, "DimL"),
                            .DimH = SafeField(rdr, "DimH"),
                            .DimP = SafeField(rdr, "DimP"),
                            .Peso = SafeField(rdr, "Peso")
                        }
                            End If
                        End Using
                    End Using
                End If
            Catch
                Return Nothing
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Lays out the table in block coordinates with the base point at the top-left corner
        ''' (0,0): X grows to the right and rows stack downward into negative Y. Column widths come
        ''' from text lengths, and a row plan fixes each row's kind and height. Lines and texts are
        ''' then emitted row by row while KWGas is totalled.
        ''' </summary>
        Private Function BuildTableBlock(outputRows As List(Of TabellaRowData),
                                          cols As List(Of TabellaColumnDef),
                                          rowH As Double, txtH As Double) As BlockDefinition
            If outputRows Is Nothing OrElse outputRows.Count = 0 _
               OrElse cols Is Nothing OrElse cols.Count = 0 Then Return Nothing

            Dim colorGrid As Color = Color.White
            Dim colorHdr As Color = Color.Cyan
            Dim colorValue As Color = Color.Yellow
            ' txtWidth is the left padding inside a cell and charW an estimated width per
            ' character, both scaled from the text height.
            Dim txtWidth As Double = txtH * 0.70
            Dim charW As Double = txtH * 0.56
            Dim cellWidths(cols.Count - 1) As Double
            For ci As Integer = 0 To cols.Count - 1
                Dim maxLen As Integer = cols(ci).Header.Length
                For Each r As TabellaRowData In outputRows
                    If r.IsLocaleHeader Then Continue For
                    Dim v As String = GetRowValue(r, cols(ci).Id)
                    If v.Length > maxLen Then maxLen = v.Length
                Next
                ' Width is characters times charW plus padding on both sides, with at least two
                ' characters. With txtH 10, a column whose longest text has 3 characters is 3 ×
                ' 5.6 + 2 × 7 = 30.8 units wide. Locale header rows are left out of the measure.
                cellWidths(ci) = Math.Max(maxLen, 2) * charW + 2.0 * txtWidth
            Next
            Dim cellLefts(cols.Count - 1) As Double : Dim xRun As Double = 0
            ' A running sum gives each column's left edge, and the final sum is the table width.
            For ci As Integer = 0 To cols.Count - 1 : cellLefts(ci) = xRun : xRun += cellWidths(ci) : Next
            Dim totalWidth As Double = xRun
            Dim plan As New List(Of TableRowEntry)()
            plan.Add(New TableRowEntry With {.Kind = KIND_COLHDR, .H = rowH})
            ' Starts True so no separator goes before the first locale; after any locale it is
            ' False, and each later locale gets a quarter-height separator above it.
            Dim firstLocaleDone As Boolean = True
            For Each r As TabellaRowData In outputRows
                If r.IsLocaleHeader Then
                    If Not firstLocaleDone Then plan.Add(New TableRowEntry With {.Kind = KIND_SEP, .H = rowH / 4.0})
                    plan.Add(New TableRowEntry With {.Kind = KIND_LOCALE, .Row = r, .H = rowH})
                    firstLocaleDone = False
                Else
                    plan.Add(New TableRowEntry With {.Kind = KIND_DATA, .Row = r, .H = rowH})
                End If
            Next
            plan.Add(New TableRowEntry With {.Kind = KIND_TOTALS, .H = rowH})
            ' Example with rowH 8 and rows L1, D, D, L2, D: header 8, L1 8, two data rows 16,
            ' separator 2, L2 8, data 8, totals 8, giving 58.
            Dim totalH As Double = plan.Sum(Function(r) r.H)
            Dim tbl As New BlockDefinition(UniqueName("_TABELLA")) With {.BasePoint = New PointF(0, 0)}

            ' Only the left, right and top borders are drawn up front; every row draws its own
            ' bottom line, so the totals row closes the table at -totalH.
            AddLine(tbl, 0, 0, 0, -totalH, colorGrid)
            AddLine(tbl, totalWidth, 0, totalWidth, -totalH, colorGrid)
            AddLine(tbl, 0, 0, totalWidth, 0, colorGrid)
            Dim totalKWG As Double = 0
            Dim cumH As Double = 0
            ' cumH is the current row's top Y; it starts at 0 and drops by each row's height.
            For Each entry As TableRowEntry In plan
                Dim rowTopY As Double = cumH
                Dim rowBotY As Double = cumH - entry.H
                Dim rowMidY As Double = cumH - entry.H / 2.0
                Select Case entry.Kind
                    Case KIND_COLHDR
                        AddLine(tbl, 0, rowBotY, totalWidth, rowBotY, colorGrid)
                        ' Dividers are drawn only between columns; the last column's right edge is
                        ' the outer border.
                        For ci As Integer = 0 To cols.Count - 2 : AddLine(tbl, cellLefts(ci) + cellWidths(ci), rowTopY, cellLefts(ci) + cellWidths(ci), rowBotY, colorGrid) : Next
                        For ci As Integer = 0 To cols.Count - 1 : AddText(tbl, cellLefts(ci) + txtWidth, rowMidY, cols(ci).Header, txtH, colorGrid) : Next


                    Case KIND_LOCALE

                        ' Locale rows have no column dividers and are drawn in the header color on
                        ' both edges. The name is taken from the row's Modello at 1.1 times the
                        ' text height, starting at the first column's padding.
                        AddLine(tbl, 0, rowTopY, totalWidth, rowTopY, colorHdr)
                        AddLine(tbl, 0, rowBotY, totalWidth, rowBotY, colorHdr)
                        AddText(tbl, txtWidth, rowMidY, entry.Row.Modello, txtH * 1.1, colorHdr)

                    Case KIND_SEP

                        AddLine(tbl, 0, rowBotY, totalWidth, rowBotY, colorGrid)

                    Case KIND_DATA
                        AddLine(tbl, 0, rowBotY, totalWidth, rowBotY, colorGrid)
                        For ci As Integer = 0 To cols.Count - 2 : AddLine(tbl, cellLefts(ci) + cellWidths(ci), rowTopY, cellLefts(ci) + cellWidths(ci), rowBotY, colorGrid) : Next
                        ' Empty values leave the cell blank instead of adding an empty text
                        ' entity.
                        For ci As Integer = 0 To cols.Count - 1 : Dim v As String = GetRowValue(entry.Row, cols(ci).Id) : If Not String.IsNullOrEmpty(v) Then AddText(tbl, cellLefts(ci) + txtWidth, rowMidY, v, txtH, colorGrid)
                        Next
                        Dim kg As Double
                        ' Commas become dots and the value is parsed with the invariant culture,
                        ' so both 2,5 and 2.5 read as 2.5; with Qty 3 that adds 7.5. Values that
                        ' fail to parse add nothing.
                        If Double.TryParse(entry.Row.KWGas.Replace(",", "."), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, kg) Then _
                         totalKWG += kg * entry.Row.Qty
                    Case KIND_TOTALS
                        AddLine(tbl, 0, rowBotY, totalWidth, rowBotY, colorGrid)
                        ' The total is written in the kwg column, with two decimals, only when
                        ' that column is shown and the total is positive.
                        Dim kgIdx As Integer = cols.FindIndex(Function(c) c.Id = "kwg")
                        If kgIdx >= 0 AndAlso totalKWG > 0 _
                       Then AddText(tbl, cellLefts(kgIdx) + txtWidth, rowMidY,
                            Localization.Loc.T("GenerateTabellaCommand_TableText_TotalFormat", totalKWG.ToString("F2", Globalization.CultureInfo.InvariantCulture)), txtH, colorValue)
                End Select
                cumH = rowBotY
            Next
            ' The definition is registered here, before placement, so the preview and the final
            ' reference share it; UniqueName keeps it from clashing with an earlier table.
            Document.AddBlock(tbl)
            Return tbl
        End Function

        ''' <summary>
        ''' Maps a column Id from the dialog to the matching row field; an unknown Id gives an empty
        ''' cell. Qty is formatted with the current culture.
        ''' </summary>
        Private Shared Function GetRowValue(row As TabellaRowData, colId As String) As String
            Select Case colId
                Case "pos" : Return row.Posizione
                Case "qty" : Return row.Qty.ToString()
                Case "mod" : Return row.Modello
                Case "desc" : Return row.Descrizione
                Case "dbit" : Return row.DbItaliano
                Case "kwg" : Return row.KWGas
                Case "kww" : Return row.KWatt
                Case "diml" : Return row.DimL
                Case "dimp" : Return row.DimP
                Case "dimh" : Return row.DimH
                Case "peso" : Return row.Peso
                Case Else : Return ""
            End Select
        End Function

        Private Shared Sub AddLine(block As BlockDefinition,
                                    x1 As Double, y1 As Double, x2 As Double, y2 As Double, c As Color)
            ' Layout coordinates are Double and are narrowed to Single here, because PointF
            ' requires it.
            Dim ln As New LineEntity(New PointF(CSng(x1), CSng(y1)), New PointF(CSng(x2), CSng(y2)))
            ln.EntityColor = c
            block.AddEntity(ln)
        End Sub

        ''' <summary>
        ''' The text is vertically centered on y, so passing a row's middle Y centers the text
        ''' within that row.
        ''' </summary>
        Private Shared Sub AddText(block As BlockDefinition,
                                    x As Double, y As Double, text As String,
                                    height As Double, c As Color)
            Dim txt As New TextEntity(New PointF(CSng(x), CSng(y)), text, height)
            txt.EntityColor = c
            txt.VerticalAlignment = VertAlign.Middle
            txt.NoMinPrintSize = True
            block.AddEntity(txt)
        End Sub

        ''' <summary>
        ''' Returns baseName if it is free; otherwise it returns the first free baseName_n counting
        ''' from 1, so _TABELLA, then _TABELLA_1, then _TABELLA_2.
        ''' </summary>
        Private Function UniqueName(baseName As String) As String
            If Not Document.Blocks.ContainsKey(baseName) Then Return baseName
            Dim n As Integer = 1
            While Document.Blocks.ContainsKey(baseName & "_" & n) : n += 1 : End While
            Return baseName & "_" & n
        End Function

        Private Sub PlaceTable(worldPt As PointF)
            ' The layer is ensured first so that both the definition's entities and the reference
            ' can be moved onto it.
            Document.EnsureLayer("Layout")
            ' The definition's own entities are reassigned too, so the table's contents sit on the
            ' same layer as the reference.
            For Each ent As EntityBase In _tableBlock.Entities : ent.Layer = "Layout" : Next
            ' Because the base point is (0,0), inserting at the click puts the table's top-left
            ' corner there.
            Dim br As New BlockReference(_tableBlock.Name, worldPt)
            br.Definition = _tableBlock
            br.Layer = "Layout"
            Document.AddEntity(br)
            _canvas.InvalidateScene()
            ' Finish comes last, after the reference is in the document and a scene redraw has
            ' been requested.
            Finish()
        End Sub

    End Class

End Namespace
