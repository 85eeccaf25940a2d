' Shows a modal catalog picker that reads category nodes and active articles from SQL Server. The
' user browses them as a tree or filters them by text, and the form returns the chosen block
' paths, code and description through public properties. The constructor builds the controls,
' loads nodes and articles once, then reselects the node saved in AppSettings. Tree selection and
' search both fill the article list from the in-memory _allArticoli. Choosing an article resolves
' its paths against configured base folders, shows its data and preview, and enables insertion.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Windows.Forms
Imports System.Drawing
Imports MiniCAD.Drawing
Imports MiniCAD.Localization

Namespace MiniCAD.Forms
    Friend Class CatalogoSelectorForm
        Inherits Form

        ''' <summary>
        ''' Each node's Name holds its NodoID as text, which RestoreLastSelection searches for and
        ''' OnNodeSelected parses back.
        ''' </summary>
        Private _tree As TreeView
        Private _listArticoli As ListView
        Private _picPreview As PictureBox
        Private _lblDimL As Label
        Private _lblDimH As Label
        Private _lblDimP As Label
        Private _lblWatt As Label
        Private _lblDesc As Label
        Private _lblPath As Label
        Private _btnOk As Button
        Private _btnCancel As Button
        ''' <summary>
        ''' While this box holds non-blank text, the list shows search results and tree selection
        ''' changes are ignored by OnNodeSelected.
        ''' </summary>
        Private _txtSearch As TextBox
        Private _lblSearchResult As Label
        Private _menu As MenuStrip


        ''' <summary>
        ''' Full 2D block path of the chosen article, built from BlocksBasePath plus the article's
        ''' relative path; the caller reads it after the dialog returns OK.
        ''' </summary>
        Public Property SelectedDwgPath As String = String.Empty
        ''' <summary>
        ''' Full 3D block path, or empty when the article has no 3D file; resolved against
        ''' Blocks3DBasePath the same way as the 2D path.
        ''' </summary>
        Public Property SelectedDwg3DPath As String = String.Empty
        Public Property SelectedCodice As String = String.Empty
        Public Property SelectedDescrizione As String = String.Empty


        ''' <summary>
        ''' One catalog tree node as read from CatalogoNodi; HasParent is False for database NULL
        ''' parents, which marks the node as a root.
        ''' </summary>
        Private Class NodoInfo
            Property NodoID As Integer
            Property NodoParentID As Integer = -1
            Property HasParent As Boolean = False
            Property Descrizione As String = String.Empty
        End Class


        ''' <summary>
        ''' One article row as read from the database; HasNodo is False when NodoID was NULL, so
        ''' such articles appear only through search, never under a tree node.
        ''' </summary>
        Private Class ArticoloInfo
            Property ArticoloID As Integer
            Property NodoID As Integer = -1
            Property HasNodo As Boolean = False
            Property Codice As String = String.Empty
            Property DescCorta As String = String.Empty
            Property DwgPath As String = String.Empty
            Property Dwg3DPath As String = String.Empty
            Property ImgPath As String = String.Empty
            Property DimL As String = String.Empty
            Property DimH As String = String.Empty
            Property DimP As String = String.Empty
            Property ConsumoWatt As String = String.Empty
        End Class


        ''' <summary>
        ''' Per-item copy of an article's display data stored in ListViewItem.Tag, so a selection
        ''' can be shown without looking the article up again; it omits the node fields.
        ''' </summary>
        Private Class ArticleTag
            Property ArticoloID As Integer
            Property Codice As String = String.Empty
            Property DescCorta As String = String.Empty
            Property DwgPath As String = String.Empty
            Property Dwg3DPath As String = String.Empty
            Property ImgPath As String = String.Empty
            Property DimL As String = String.Empty
            Property DimH As String = String.Empty
            Property DimP As String = String.Empty
            Property ConsumoWatt As String = String.Empty
        End Class


        ''' <summary>
        ''' Every loaded article, filled once by LoadTree; stays Nothing when no connection string
        ''' is set or loading fails, and both list-filling handlers check for that.
        ''' </summary>
        Private _allArticoli As List(Of ArticoloInfo)

        '─── Costruttore ───────────────────────────────────────
        Public Sub New()
            ' Loc.T resolves a localized string by key; all visible texts on the form come from
            ' it.
            Text = Loc.T("CatalogoSelectorForm_Title")
            Size = New Size(780, 580)
            MinimumSize = New Size(560, 460)
            StartPosition = FormStartPosition.CenterParent
            FormBorderStyle = FormBorderStyle.SizableToolWindow
            BackColor = Color.FromArgb(40, 40, 55)
            ForeColor = Color.White

            ' Order matters: LoadTree needs the controls, and RestoreLastSelection needs the
            ' filled tree so that Find can locate the saved node.
            BuildUI()
            LoadTree()
            ' Setting SelectedNode here raises AfterSelect, so the saved node's articles are
            ' already listed when the form opens.
            RestoreLastSelection()
        End Sub

        '─── Costruzione UI ────────────────────────────────────
        Private Sub BuildUI()

            ' ── MenuStrip ───────────────────────────────────
            _menu = New MenuStrip() With {
                .BackColor = Color.FromArgb(30, 30, 45),
                .ForeColor = Color.White,
                .Dock = DockStyle.Top,
                .RenderMode = ToolStripRenderMode.Professional
            }

            ' The custom color table keeps the menu's hover, pressed and dropdown colors in the
            ' dark palette instead of the system defaults.
            Dim rend As New ToolStripProfessionalRenderer(New DarkMenuColorTable())
            _menu.Renderer = rend

            Dim mnuSettings As New ToolStripMenuItem(Loc.T("CatalogoSelectorForm_Menu_Settings")) With {.ForeColor = Color.White}
            Dim mnuDwg = New ToolStripMenuItem(Loc.T("CatalogoSelectorForm_Menu_DwgPath")) With {.ForeColor = Color.White}
            AddHandler mnuDwg.Click, AddressOf OnImpostaPercorsoDwg
            Dim mnuImg = New ToolStripMenuItem(Loc.T("CatalogoSelectorForm_Menu_ImgPath")) With {.ForeColor = Color.White}
            AddHandler mnuImg.Click, AddressOf OnImpostaPercorsoImg
            mnuSettings.DropDownItems.Add(mnuDwg)
            mnuSettings.DropDownItems.Add(mnuImg)
            _menu.Items.Add(mnuSettings)

            Me.Controls.Add(_menu)
            ' Registering the strip as MainMenuStrip gives it the form's keyboard menu handling.
            Me.MainMenuStrip = _menu

            ' ── TreeView ─────────────────────────────────
            _tree = New TreeView() With {
            .Location = New Point(8, 38),
            .Size = New Size(320, 462),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left,
            .BackColor = Color.FromArgb(45, 45, 60),
            .ForeColor = Color.White,
            .BorderStyle = BorderStyle.FixedSingle,
            .HideSelection = False,
            .ShowRootLines = True,
            .ShowLines = True
        }
            ' Tree is anchored top, bottom and left, so it grows only vertically while the right
            ' panel takes the extra width.
            AddHandler _tree.AfterSelect, AddressOf OnNodeSelected

            ' ── Pannello destro ──────────────────────────
            Dim rp As Panel
            rp = New Panel() With {
                .Location = New Point(336, 38),
                .Size = New Size(420, 462),
                .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right,
                .BackColor = Color.FromArgb(45, 45, 60),
                .BorderStyle = BorderStyle.FixedSingle
            }

            ' search bar
            Dim lblSearch As New Label() With {
                .Text = Loc.T("CatalogoSelectorForm_Lbl_Search"),
                .Font = New Font("Segoe UI", 9, FontStyle.Bold),
                .ForeColor = Color.LightGray,
                .Location = New Point(8, 10),
                .AutoSize = True
            }
            _txtSearch = New TextBox() With {
                .Location = New Point(58, 7),
                .Size = New Size(230, 22),
                .BackColor = Color.FromArgb(55, 55, 75),
                .ForeColor = Color.White,
                .BorderStyle = BorderStyle.FixedSingle,
                .Font = New Font("Segoe UI", 9)
            }
            _lblSearchResult = New Label() With {
                .Text = String.Empty,
                .ForeColor = Color.FromArgb(140, 200, 255),
                .Location = New Point(296, 10),
                .AutoSize = True,
                .Font = New Font("Segoe UI", 8)
            }
            ' Every keystroke refilters the whole article list in memory; there is no database
            ' round-trip during search.
            AddHandler _txtSearch.TextChanged, AddressOf OnSearchChanged

            ' lista articoli
            Dim lblArts As New Label() With {
                .Text = Loc.T("CatalogoSelectorForm_Lbl_Articoli"),
                .Font = New Font("Segoe UI", 9, FontStyle.Bold),
                .ForeColor = Color.LightGray,
                .Location = New Point(8, 38),
                .AutoSize = True
            }

            ' Single selection only: OnArticleSelected always reads SelectedItems(0).
            _listArticoli = New ListView() With {
                .Location = New Point(8, 58),
                .Size = New Size(400, 148),
                .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
                .BackColor = Color.FromArgb(35, 35, 50),
                .ForeColor = Color.White,
                .BorderStyle = BorderStyle.FixedSingle,
                .View = View.Details,
                .FullRowSelect = True,
                .MultiSelect = False,
                .HeaderStyle = ColumnHeaderStyle.Nonclickable
            }
            _listArticoli.Columns.Add(Loc.T("CatalogoSelectorForm_Col_Codice"), 110)
            _listArticoli.Columns.Add(Loc.T("CatalogoSelectorForm_Col_Descrizione"), 282)
            ' SelectedIndexChanged also fires when an item is deselected, which OnArticleSelected
            ' handles by clearing everything.
            AddHandler _listArticoli.SelectedIndexChanged, AddressOf OnArticleSelected
            ' Double-click confirms only when an insertable article is selected, mirroring the OK
            ' button's enabled state.
            AddHandler _listArticoli.DoubleClick, Sub(s, ev)
                                                      If _btnOk.Enabled Then
                                                          Me.DialogResult = DialogResult.OK
                                                          Me.Close()
                                                      End If
                                                  End Sub

            ' immagine + dati
            _picPreview = New PictureBox() With {
                .Location = New Point(8, 214),
                .Size = New Size(185, 155),
                .Anchor = AnchorStyles.Top Or AnchorStyles.Left,
                .BackColor = Color.FromArgb(28, 28, 40),
                .BorderStyle = BorderStyle.FixedSingle,
                .SizeMode = PictureBoxSizeMode.Zoom
            }

            ' Data labels start just right of the 185-pixel preview (8 + 185 + 7); width 420 - 200
            ' - 8 = 212 pixels.
            Dim rx As Integer = 200
            Dim rw As Integer = rp.Width - rx - 8

            Dim fParam = New Font("Segoe UI", 8)
            Dim fLblColor = Color.FromArgb(160, 200, 255)
            Dim fValColor = Color.White

            ' Each label starts as "caption —" and is rewritten by SetDataField when an article is
            ' selected.
            _lblDimL = MakeDataLabel(rx, 214, rw, fLblColor, fValColor, fParam, Loc.T("CatalogoSelectorForm_Field_DimL"))
            _lblDimH = MakeDataLabel(rx, 242, rw, fLblColor, fValColor, fParam, Loc.T("CatalogoSelectorForm_Field_DimH"))
            _lblDimP = MakeDataLabel(rx, 270, rw, fLblColor, fValColor, fParam, Loc.T("CatalogoSelectorForm_Field_DimP"))
            _lblWatt = MakeDataLabel(rx, 298, rw, fLblColor, fValColor, fParam, Loc.T("CatalogoSelectorForm_Field_Watt"))

            ' descrizione
            _lblDesc = New Label() With {
                .Text = String.Empty,
                .ForeColor = Color.White,
                .Location = New Point(8, 377),
                .Size = New Size(400, 40),
                .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right,
                .Font = New Font("Segoe UI", 9)
            }

            ' percorso
            _lblPath = New Label() With {
                .Text = String.Empty,
                .ForeColor = Color.FromArgb(140, 200, 255),
                .Location = New Point(8, 420),
                .Size = New Size(400, 36),
                .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right,
                .Font = New Font("Segoe UI", 7.5)
            }

            ' Everything in the right panel is positioned relative to the panel, not the form.
            rp.Controls.AddRange({lblSearch, _txtSearch, _lblSearchResult, _
             lblArts, _listArticoli, _
             _picPreview, _lblDimL, _lblDimH, _lblDimP, _lblWatt, _
             _lblDesc, _lblPath})

            ' ── Pulsanti ─────────────────────────────────
            _btnOk = New Button() With {
                .Text = Loc.T("CatalogoSelectorForm_Btn_Insert"),
                .Size = New Size(95, 30),
                .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right,
                .FlatStyle = FlatStyle.Flat,
                .BackColor = Color.FromArgb(55, 95, 145),
                .ForeColor = Color.White,
                .DialogResult = DialogResult.OK,
                .Enabled = False
            }
            _btnCancel = New Button() With {
                .Text = Loc.T("Common_Cancel"),
                .Size = New Size(95, 30),
                .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right,
                .FlatStyle = FlatStyle.Flat,
                .BackColor = Color.FromArgb(80, 55, 55),
                .ForeColor = Color.White,
                .DialogResult = DialogResult.Cancel
            }

            For Each btn In {_btnOk, _btnCancel}
                btn.FlatAppearance.BorderColor = Color.FromArgb(80, 100, 130)
            Next

            ' Enter triggers _btnOk and Escape triggers _btnCancel.
            Me.AcceptButton = _btnOk
            Me.CancelButton = _btnCancel

            ' Owner-draw: con il pulsante disabilitato il testo viene ridisegnato
            ' manualmente in bianco per avere un look coerente col tema dark.
            AddHandler _btnOk.Paint,
        Sub(s, ev)
            ' Only the disabled state is touched; the enabled button keeps standard flat
            ' rendering.
            If Not _btnOk.Enabled Then
                Using sf As New StringFormat()
                    sf.Alignment = StringAlignment.Center
                    sf.LineAlignment = StringAlignment.Center
                    ev.Graphics.DrawString(_btnOk.Text, _btnOk.Font, Brushes.White, _btnOk.ClientRectangle, sf)
                End Using
            End If
        End Sub

            ' ── Riposizionamento bottoni in basso a destra ─────────────
            AddHandler Me.Resize,
            Sub(s, ev)
                ' Offsets come from the 95x30 buttons: Cancel sits 8 pixels from the right edge
                ' (95 + 8 = 103) and OK 6 pixels left of it (103 + 95 + 6 = 204); both 8 pixels
                ' above the bottom (30 + 8 = 38).
                _btnCancel.Location = New Point(Me.ClientSize.Width - 103, Me.ClientSize.Height - 38)
                _btnOk.Location = New Point(Me.ClientSize.Width - 204, Me.ClientSize.Height - 38)
            End Sub

            Me.Controls.AddRange({_tree, rp, _btnOk, _btnCancel})
            ' Initial placement is done explicitly because Resize may not fire before the form is
            ' first shown.
            _btnCancel.Location = New Point(Me.ClientSize.Width - 103, Me.ClientSize.Height - 38)
            _btnOk.Location = New Point(Me.ClientSize.Width - 204, Me.ClientSize.Height - 38)
        End Sub

        ''' <summary>
        ''' Builds one read-only data line; its initial text equals what SetDataField produces for
        ''' an empty value (caption + " —").
        ''' </summary>
        Private Shared Function MakeDataLabel(x As Integer, y As Integer, w As Integer,
                        captionColor As Color, valueColor As Color,
                        f As Font, caption As String) As Label
            Return New Label() With {
                .Location = New Point(x, y),
                .Size = New Size(w, 26),
                .Font = f,
                .ForeColor = valueColor,
                .BackColor = Color.Transparent,
                .Text = caption & " —",
                .Tag = caption
            }
        End Function

        '─── Caricamento DB ────────────────────────────────────
        Private Sub LoadTree()
            ' Without a connection string the warning is shown and _allArticoli stays Nothing,
            ' leaving an empty tree and list.
            Dim connStr = AppSettings.DatabaseConnectionString
            If String.IsNullOrWhiteSpace(connStr) Then
                MessageBox.Show(Loc.T("CatalogoSelectorForm_Msg_ConnectionNotConfigured"),
                    Loc.T("CatalogoSelectorForm_Title_Catalogo"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            Try
                Using conn As New SqlConnection(connStr)
                    conn.Open()
                    Dim allNodi = GetNodi(conn)
                    ' Nodes and articles are read on the same open connection, one reader at a
                    ' time, before the tree is built.
                    _allArticoli = GetArticoli(conn)

                    ' Roots are nodes whose parent column was NULL; a node whose parent ID matches
                    ' no loaded node never appears in the tree.
                    Dim roots As New List(Of NodoInfo)
                    For Each n In allNodi
                        If Not n.HasParent Then roots.Add(n)
                    Next
                    ' Displayed order is case-insensitive by description, whatever order the query
                    ' returned.
                    roots.Sort(Function(x, y) String.Compare(x.Descrizione, y.Descrizione, StringComparison.OrdinalIgnoreCase))

                    ' BeginUpdate/EndUpdate suppress repainting while the whole tree is rebuilt.
                    _tree.BeginUpdate()
                    _tree.Nodes.Clear()
                    For Each root In roots
                        Dim tn As New TreeNode(root.Descrizione)
                        tn.Name = root.NodoID.ToString()
                        AddChildNodes(tn, root.NodoID, allNodi)
                        _tree.Nodes.Add(tn)
                    Next
                    _tree.EndUpdate()
                End Using
            Catch sqlEx As SqlException
                ' SQL Server errors get their own message key; any other failure falls through to
                ' the generic load-error message.
                MessageBox.Show(Loc.T("CatalogoSelectorForm_Err_SqlServer", sqlEx.Message),
                    Loc.T("CatalogoSelectorForm_Title_Catalogo"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Catch ex As Exception
                MessageBox.Show(Loc.T("CatalogoSelectorForm_Err_LoadCatalog", ex.Message),
                    Loc.T("CatalogoSelectorForm_Title_Catalogo"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Sub

        ''' <summary>
        ''' Reads every catalog node; NULL NodoParentID leaves the defaults -1 and HasParent False.
        ''' </summary>
        Private Shared Function GetNodi(conn As SqlConnection) As List(Of NodoInfo)
            Dim result As New List(Of NodoInfo)
            Using cmd As New SqlCommand(
        "SELECT NodoID, NodoParentID, Descrizione FROM CatalogoNodi ORDER BY Percorso, Ordine",
        conn)
                Using rdr = cmd.ExecuteReader()
                    While rdr.Read()
                        Dim n As New NodoInfo()
                        n.NodoID = CInt(rdr("NodoID"))
                        If Not IsDBNull(rdr("NodoParentID")) Then
                            n.NodoParentID = CInt(rdr("NodoParentID"))
                            n.HasParent = True
                        End If
                        ' Descriptions are trimmed so padding in the database does not affect
                        ' sorting or display.
                        n.Descrizione = rdr("Descrizione").ToString().Trim()
                        result.Add(n)
                    End While
                End Using
            End Using
            Return result
        End Function

        ''' <summary>
        ''' Returns only active articles (Attivo = 1) with a non-blank 2D path. COALESCE turns NULL
        ''' columns into empty strings, so every field except NodoID reads as text; numeric
        ''' dimensions arrive pre-formatted by the CAST. The LEFT JOIN keeps articles with no
        ''' description row for LinguaID 1, giving them an empty DescCorta.
        ''' </summary>
        Private Shared Function GetArticoli(conn As SqlConnection) As List(Of ArticoloInfo)
            Dim result As New List(Of ArticoloInfo)
            Using cmd As New SqlCommand(
        "SELECT a.ArticoloID, a.NodoID, " &
        "a.[2D], COALESCE(a.[3D], '') AS [3D], " &
        "COALESCE(a.Codice,  '')        AS Codice, " &
        "COALESCE(a.IMG01,   '')        AS IMG01, " &
        "COALESCE(CAST(a.DimL        AS nvarchar(20)), '') AS DimL, " &
        "COALESCE(CAST(a.DimH        AS nvarchar(20)), '') AS DimH, " &
        "COALESCE(CAST(a.DimP        AS nvarchar(20)), '') AS DimP, " &
        "COALESCE(CAST(a.ConsumoWatt AS nvarchar(20)), '') AS ConsumoWatt, " &
        "COALESCE(ad.DescCorta, '')   AS DescCorta " &
        "FROM Articoli a " &
        "LEFT JOIN ArticoliDescrizioni ad   ON ad.ArticoloID = a.ArticoloID AND ad.LinguaID = 1 " &
        "WHERE a.Attivo = 1   AND a.[2D] IS NOT NULL   AND LEN(LTRIM(RTRIM(a.[2D]))) > 0 " &
        "ORDER BY a.Codice, ad.DescCorta",
        conn)
                Using rdr = cmd.ExecuteReader()
                    While rdr.Read()
                        Dim aInfo As New ArticoloInfo()
                        aInfo.ArticoloID = CInt(rdr("ArticoloID"))
                        ' NodoID is the only article column that can still be NULL here; HasNodo
                        ' records whether it was set.
                        If Not IsDBNull(rdr("NodoID")) Then
                            aInfo.NodoID = CInt(rdr("NodoID"))
                            aInfo.HasNodo = True
                        End If
                        aInfo.DwgPath = rdr("2D").ToString().Trim()
                        aInfo.Dwg3DPath = rdr("3D").ToString().Trim()
                        aInfo.Codice = rdr("Codice").ToString().Trim()
                        aInfo.ImgPath = rdr("IMG01").ToString().Trim()
                        aInfo.DimL = rdr("DimL").ToString().Trim()
                        aInfo.DimH = rdr("DimH").ToString().Trim()
                        aInfo.DimP = rdr("DimP").ToString().Trim()
                        aInfo.ConsumoWatt = rdr("ConsumoWatt").ToString().Trim()
                        aInfo.DescCorta = rdr("DescCorta").ToString().Trim()
                        result.Add(aInfo)
                    End While
                End Using
            End Using
            Return result
        End Function

        ''' <summary>
        ''' Recursively adds every node whose parent is parentID, sorted by description. Each call
        ''' scans the full list, so building the tree costs one pass per node. Example: nodes 1
        ''' (root), 5 (parent 1), 9 (parent 5) yield 1 &gt; 5 &gt; 9.
        ''' </summary>
        Private Shared Sub AddChildNodes(parent As TreeNode, parentID As Integer, nodi As List(Of NodoInfo))
            Dim children As New List(Of NodoInfo)
            For Each n In nodi
                If n.HasParent AndAlso n.NodoParentID = parentID Then
                    children.Add(n)
                End If
            Next
            children.Sort(Function(x, y) String.Compare(x.Descrizione, y.Descrizione, StringComparison.OrdinalIgnoreCase))
            For Each c In children
                Dim tn As New TreeNode(c.Descrizione)
                tn.Name = c.NodoID.ToString()
                AddChildNodes(tn, c.NodoID, nodi)
                parent.Nodes.Add(tn)
            Next
        End Sub

        ''' <summary>
        ''' Reselects the node stored by a previous OnNodeSelected; nothing happens if the ID is
        ''' empty or no longer in the tree.
        ''' </summary>
        Private Sub RestoreLastSelection()
            Dim lastNodeID = AppSettings.CatalogoLastNodeID
            If String.IsNullOrEmpty(lastNodeID) Then Return
            ' Find with searchAllChildren True matches on node Name at any depth; the first match
            ' is used.
            Dim found() = _tree.Nodes.Find(lastNodeID, True)
            If found.Length > 0 Then
                Dim nd = found(0)
                ' EnsureVisible expands the ancestors so the restored node is actually shown.
                nd.EnsureVisible()
                _tree.SelectedNode = nd
            End If
        End Sub


        Private Sub OnNodeSelected(sender As Object, e As TreeViewEventArgs)
            ' Acts only when the search box is empty, so clicking the tree during a search leaves
            ' the results and the saved last node untouched.
            If String.IsNullOrWhiteSpace(_txtSearch?.Text) Then
                _listArticoli.Items.Clear()
                ClearPreview()
                ClearDataFields()
                _lblDesc.Text = String.Empty
                _lblPath.Text = String.Empty
                SelectedDwgPath = String.Empty
                SelectedDwg3DPath = String.Empty
                _btnOk.Enabled = False
                _lblSearchResult.Text = String.Empty

                ' The node ID is persisted on every selection, including the one made by
                ' RestoreLastSelection.
                If e.Node IsNot Nothing Then AppSettings.SaveCatalogoLastNodeID(e.Node.Name)

                Dim nodeID As Integer
                ' A failed parse or a missing article list leaves the list empty after the reset
                ' above.
                If Integer.TryParse(e.Node?.Name, nodeID) AndAlso _allArticoli IsNot Nothing Then
                    Dim arts As New List(Of ArticoloInfo)
                    For Each a In _allArticoli
                        If a.HasNodo AndAlso a.NodoID = nodeID Then
                            arts.Add(a)
                        End If
                    Next
                    ' Sorts on code and description joined, e.g. "AB"+"Z" gives "ABZ" and "A"+"BC"
                    ' gives "ABC", so the second article comes first.
                    arts.Sort(Function(x, y) String.Compare(x.Codice & x.DescCorta, y.Codice & y.DescCorta, StringComparison.OrdinalIgnoreCase))
                    PopulateList(arts)
                End If
            End If
        End Sub

        '─── Ricerca ───────────────────────────────────────────
        Private Sub OnSearchChanged(sender As Object, e As EventArgs)
            ' Leading and trailing spaces are ignored, so a query of only spaces counts as empty.
            Dim q As String = _txtSearch.Text.Trim()

            If String.IsNullOrEmpty(q) Then
                _listArticoli.Items.Clear()
                ClearPreview()
                ClearDataFields()
                _lblDesc.Text = String.Empty
                _lblPath.Text = String.Empty
                SelectedDwgPath = String.Empty
                _btnOk.Enabled = False
                _lblSearchResult.Text = String.Empty
                ' Clearing the search hands control back to the tree: replaying AfterSelect for
                ' the current node refills the list with that node's articles.
                If _tree.SelectedNode IsNot Nothing Then OnNodeSelected(Me, New TreeViewEventArgs(_tree.SelectedNode))
                Return
            End If

            If _allArticoli Is Nothing Then Return

            ' Search covers every loaded article, including those without a node, regardless of
            ' the selected tree node; results keep the query's Codice, DescCorta order.
            Dim filtered As New List(Of ArticoloInfo)
            For Each a In _allArticoli
                ' Case-insensitive substring match on either field, e.g. "led" matches code
                ' "LED-40" or description "Faretto led".
                If a.Codice.IndexOf(q, StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                   a.DescCorta.IndexOf(q, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    filtered.Add(a)
                End If
            Next

            ' Loc.T takes the count as a format argument for the found message.
            _lblSearchResult.Text =
                If(filtered.Count = 0,
                    Loc.T("CatalogoSelectorForm_Search_NoResults"),
                    Loc.T("CatalogoSelectorForm_Search_FoundCount", filtered.Count))

            PopulateList(filtered)
        End Sub

        '─── Articolo selezionato ──────────────────────────────
        Private Sub OnArticleSelected(sender As Object, e As EventArgs)
            ' No selection resets every output property and disables OK, so a dialog closed
            ' afterwards never returns a previous article.
            If _listArticoli.SelectedItems.Count = 0 Then
                ClearPreview()
                ClearDataFields()
                _lblDesc.Text = String.Empty
                _lblPath.Text = String.Empty
                SelectedDwgPath = String.Empty
                SelectedDwg3DPath = String.Empty
                SelectedCodice = String.Empty
                SelectedDescrizione = String.Empty
                _btnOk.Enabled = False
                Return
            End If

            Dim tag = TryCast(_listArticoli.SelectedItems(0).Tag, ArticleTag)
            If tag IsNot Nothing Then
                Dim base As String = AppSettings.BlocksBasePath
                ' With no base folder the stored path is used as is; otherwise Path.Combine joins
                ' them, e.g. "C:\Blocks" + "chairs\c1.dwg" gives "C:\Blocks\chairs\c1.dwg".
                ' Path.Combine returns the second part alone when it is already rooted.
                Dim full As String = If(String.IsNullOrWhiteSpace(base), tag.DwgPath, Path.Combine(base, tag.DwgPath))
                Dim base3d As String = AppSettings.Blocks3DBasePath
                Dim full3D As String = String.Empty
                ' A blank 3D path stays empty instead of becoming the bare base folder.
                If Not String.IsNullOrWhiteSpace(tag.Dwg3DPath) Then
                    full3D = If(String.IsNullOrWhiteSpace(base3d), tag.Dwg3DPath, Path.Combine(base3d, tag.Dwg3DPath))
                End If

                ' Shows "[code]  description", or the description alone when the article has no
                ' code.
                _lblDesc.Text = If(String.IsNullOrEmpty(tag.Codice), tag.DescCorta, $"[{tag.Codice}]  {tag.DescCorta}")
                _lblPath.Text = Loc.T("CatalogoSelectorForm_Lbl_Block2DPath") & Environment.NewLine & full
                SelectedDwgPath = full
                SelectedDwg3DPath = full3D
                SelectedCodice = tag.Codice
                SelectedDescrizione = tag.DescCorta
                ' OK depends on the relative 2D path, not on whether the combined file exists on
                ' disk.
                _btnOk.Enabled = Not String.IsNullOrWhiteSpace(tag.DwgPath)

                SetDataField(_lblDimL, Loc.T("CatalogoSelectorForm_Field_DimL"), tag.DimL)
                SetDataField(_lblDimH, Loc.T("CatalogoSelectorForm_Field_DimH"), tag.DimH)
                SetDataField(_lblDimP, Loc.T("CatalogoSelectorForm_Field_DimP"), tag.DimP)
                SetDataField(_lblWatt, Loc.T("CatalogoSelectorForm_Field_Watt"), tag.ConsumoWatt)

                ' Preview loading runs last, after all text fields are updated.
                LoadPreview(tag.ImgPath)
            End If
        End Sub

        '─── Helper lista ──────────────────────────────────────
        Private Sub PopulateList(arts As List(Of ArticoloInfo))
            _listArticoli.BeginUpdate()
            _listArticoli.Items.Clear()
            For Each a In arts
                ' Articles without a code are labeled by ID, e.g. ArticoloID 57 shows as "[57]".
                Dim cod As String = If(String.IsNullOrEmpty(a.Codice), $"[{a.ArticoloID}]", a.Codice)
                Dim desc As String = a.DescCorta
                Dim item As New ListViewItem(cod)
                item.SubItems.Add(desc)
                item.Tag = New ArticleTag() With {
                    .ArticoloID = a.ArticoloID,
                    .Codice = a.Codice,
                    .DescCorta = a.DescCorta,
                    .DwgPath = a.DwgPath,
                    .Dwg3DPath = a.Dwg3DPath,
                    .ImgPath = a.ImgPath,
                    .DimL = a.DimL,
                    .DimH = a.DimH,
                    .DimP = a.DimP,
                    .ConsumoWatt = a.ConsumoWatt
                }
                _listArticoli.Items.Add(item)
            Next
            _listArticoli.EndUpdate()
        End Sub


        '─── Dati articolo ──────────────────────────────────────
        Private Shared Sub SetDataField(lbl As Label, caption As String, value As String)
            lbl.Text = caption & " " & If(String.IsNullOrWhiteSpace(value), "—", value)
        End Sub

        Private Sub ClearDataFields()
            SetDataField(_lblDimL, Loc.T("CatalogoSelectorForm_Field_DimL"), String.Empty)
            SetDataField(_lblDimH, Loc.T("CatalogoSelectorForm_Field_DimH"), String.Empty)
            SetDataField(_lblDimP, Loc.T("CatalogoSelectorForm_Field_DimP"), String.Empty)
            SetDataField(_lblWatt, Loc.T("CatalogoSelectorForm_Field_Watt"), String.Empty)
        End Sub

        '─── Immagine ──────────────────────────────────────────
        Private Sub LoadPreview(imgRelPath As String)
            ' Clearing first ensures a failed load never leaves the previous article's image on
            ' screen.
            ClearPreview()
            If String.IsNullOrWhiteSpace(imgRelPath) Then Return
            Dim base As String = AppSettings.ImagesBasePath
            Dim full As String = If(String.IsNullOrWhiteSpace(base), imgRelPath, Path.Combine(base, imgRelPath))
            If Not File.Exists(full) Then Return
            Try
                ' The file is read fully into memory so the image file itself is not held open.
                Dim bytes = File.ReadAllBytes(full)
                Dim ms = New MemoryStream(bytes)
                ' Image.FromStream needs its stream to stay open for the image's lifetime, so the
                ' MemoryStream is kept alive with the image.
                _picPreview.Image = Image.FromStream(ms)
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Detaches the image before disposing it, so the PictureBox never paints a disposed
        ''' bitmap.
        ''' </summary>
        Private Sub ClearPreview()
            Dim old = _picPreview.Image
            _picPreview.Image = Nothing
            old?.Dispose()
        End Sub

        '─── Menu Impostazioni ─────────────────────────────────
        Private Sub OnImpostaPercorsoDwg(sender As Object, e As EventArgs)
            Using dlg As New FolderBrowserDialog()
                dlg.Description = Loc.T("CatalogoSelectorForm_FolderDlg_DwgDescription")
                dlg.ShowNewFolderButton = False
                ' The dialog opens at the current folder only when that folder still exists.
                If Not String.IsNullOrWhiteSpace(AppSettings.BlocksBasePath) AndAlso
               Directory.Exists(AppSettings.BlocksBasePath) Then
                    dlg.SelectedPath = AppSettings.BlocksBasePath
                End If
                If dlg.ShowDialog(Me) = DialogResult.OK Then
                    AppSettings.SaveBlocksBasePath(dlg.SelectedPath)
                    MessageBox.Show(Loc.T("CatalogoSelectorForm_Msg_DwgPathUpdated", dlg.SelectedPath),
                    Loc.T("CatalogoSelectorForm_Title_Settings"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Same flow as the DWG setting, for the preview images folder; the new folder applies from
        ''' the next image load.
        ''' </summary>
        Private Sub OnImpostaPercorsoImg(sender As Object, e As EventArgs)
            Using dlg As New FolderBrowserDialog()
                dlg.Description = Loc.T("CatalogoSelectorForm_FolderDlg_ImgDescription")
                dlg.ShowNewFolderButton = False
                If Not String.IsNullOrWhiteSpace(AppSettings.ImagesBasePath) AndAlso
               Directory.Exists(AppSettings.ImagesBasePath) Then
                    dlg.SelectedPath = AppSettings.ImagesBasePath
                End If
                If dlg.ShowDialog(Me) = DialogResult.OK Then
                    AppSettings.SaveImagesBasePath(dlg.SelectedPath)
                    MessageBox.Show(Loc.T("CatalogoSelectorForm_Msg_ImgPathUpdated", dlg.SelectedPath),
                    Loc.T("CatalogoSelectorForm_Title_Settings"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End Using
        End Sub


        '─── Dispose ───────────────────────────────────────────
        Protected Overrides Sub Dispose(disposing As Boolean)
            ' Releases the preview bitmap, which the PictureBox does not dispose on its own.
            If disposing Then ClearPreview()
            MyBase.Dispose(disposing)
        End Sub

        '─── DarkMenuColorTable ────────────────────────────────
        Private Class DarkMenuColorTable
            Inherits ProfessionalColorTable
            ''' <summary>
            ''' Dark palette for the menu; begin and end gradient values are equal so backgrounds
            ''' render as flat colors.
            ''' </summary>
            Public Overrides ReadOnly Property MenuItemSelected As Color
                Get
                    Return Color.FromArgb(65, 65, 90)
                End Get
            End Property
            Public Overrides ReadOnly Property MenuItemBorder As Color
                Get
                    Return Color.FromArgb(80, 100, 140)
                End Get
            End Property
            Public Overrides ReadOnly Property MenuBorder As Color
                Get
                    Return Color.FromArgb(60, 60, 80)
                End Get
            End Property
            Public Overrides ReadOnly Property ToolStripDropDownBackground As Color
                Get
                    Return Color.FromArgb(40, 40, 58)
                End Get
            End Property
            ''' <summary>
            ''' The image margin uses the dropdown background color so the menu items show no
            ''' separate margin strip.
            ''' </summary>
            Public Overrides ReadOnly Property ImageMarginGradientBegin As Color
                Get
                    Return Color.FromArgb(40, 40, 58)
                End Get
            End Property
            Public Overrides ReadOnly Property ImageMarginGradientMiddle As Color
                Get
                    Return Color.FromArgb(40, 40, 58)
                End Get
            End Property
            Public Overrides ReadOnly Property ImageMarginGradientEnd As Color
                Get
                    Return Color.FromArgb(40, 40, 58)
                End Get
            End Property
            Public Overrides ReadOnly Property MenuStripGradientBegin As Color
                Get
                    Return Color.FromArgb(30, 30, 45)
                End Get
            End Property
            Public Overrides ReadOnly Property MenuStripGradientEnd As Color
                Get
                    Return Color.FromArgb(30, 30, 45)
                End Get
            End Property
            Public Overrides ReadOnly Property MenuItemSelectedGradientBegin As Color
                Get
                    Return Color.FromArgb(65, 65, 90)
                End Get
            End Property
            Public Overrides ReadOnly Property MenuItemSelectedGradientEnd As Color
                Get
                    Return Color.FromArgb(65, 65, 90)
                End Get
            End Property
            ''' <summary>
            ''' Pressed items use a slightly darker shade than hovered items.
            ''' </summary>
            Public Overrides ReadOnly Property MenuItemPressedGradientBegin As Color
                Get
                    Return Color.FromArgb(50, 50, 75)
                End Get
            End Property
            Public Overrides ReadOnly Property MenuItemPressedGradientEnd As Color
                Get
                    Return Color.FromArgb(50, 50, 75)
                End Get
            End Property
        End Class

    End Class
End Namespace
