' Shows a catalog browser dialog with a tree of families on the left and, on the right, the
' selected family's articles, a search box, an image preview and four data fields. The constructor
' builds the controls and loads families and articles either from a web API or directly from SQL
' Server, depending on AppSettings. It then builds the tree and reselects the node saved last
' time. Selecting a node or typing a query fills the list, either from the cached articles or, for
' EXTRA nodes, from a fresh per-family query. Selecting a row resolves block paths against
' configured base folders, fills the public Selected* properties and enables Insert.
' Right-clicking the EXTRA branch offers create, rename and delete of folders; each writes to the
' source and then rebuilds the whole tree.
Imports System.Data.SqlClient
Imports System.IO
Imports MiniCAD.Drawing
Imports MiniCADLicensing
Imports MiniCAD.Licensing

Namespace MiniCAD.Forms
''' <summary>
''' Closing with OK, whether through the Insert button, Enter or a double-click on a row, leaves the
''' Selected* properties holding the values of the row selected at that moment.
''' </summary>
Friend Class AsOfferteSelectorForm

    ''' <summary>
    ''' One family row. Father 0 marks a top-level family placed under the ALI root, and Father -1 a
    ''' family placed directly under the EXTRA root. Any other value is the Idx of its parent
    ''' family.
    ''' </summary>
    Private Class FamigliaInfo
        Public Property Idx        As Integer
        Public Property Father     As Integer = 0
        Public Property Descrizione As String = String.Empty
    End Class

    ''' <summary>
    ''' One article as loaded from either source. Father is the Idx of the family it belongs to and
    ''' is what ALI node selection filters on. The block fields and ImgPath are resolved against the
    ''' configured base folders only when a row is selected.
    ''' </summary>
    Private Class ArticoloInfo
        Public Property Idx        As Integer
        Public Property Father     As Integer = 0
        Public Property Modello    As String = String.Empty
        Public Property DbItaliano As String = String.Empty
        Public Property Marca      As String = String.Empty
        Public Property Fornitore  As String = String.Empty
        Public Property AcadBlk2D  As String = String.Empty
        Public Property AcadBlk3D  As String = String.Empty
        Public Property ImgPath    As String = String.Empty
        Public Property Dimensioni As String = String.Empty
        Public Property Kwatt      As String = String.Empty
        Public Property Kcal       As String = String.Empty
        Public Property Peso       As String = String.Empty
    End Class

    ''' <summary>
    ''' Copy of an article's fields attached to each list row, so selecting a row needs no lookup
    ''' back into the cached list. It carries no Father, because nothing after the list reads it.
    ''' </summary>
    Private Class ArticleTag
        Public Property Idx        As Integer
        Public Property Modello    As String = String.Empty
        Public Property DbItaliano As String = String.Empty
        Public Property Marca      As String = String.Empty
        Public Property Fornitore  As String = String.Empty
        Public Property AcadBlk2D  As String = String.Empty
        Public Property AcadBlk3D  As String = String.Empty
        Public Property ImgPath    As String = String.Empty
        Public Property Dimensioni As String = String.Empty
        Public Property Kwatt      As String = String.Empty
        Public Property Kcal       As String = String.Empty
        Public Property Peso       As String = String.Empty
    End Class

    ''' <summary>
    ''' Attached to every tree node. IsRoot is set only on the two top nodes. FamigliaIdx is the
    ''' family Idx for ordinary nodes, -1 for the EXTRA root, and left at 0 for the ALI root.
    ''' </summary>
    Private Class NodeTag
        Public Property Branch      As BranchKind
        Public Property IsRoot      As Boolean
        Public Property FamigliaIdx As Integer
    End Class

    ''' <summary>
    ''' Display text of the second root node; the first root takes its text from
    ''' AppSettings.AsOfferteRootName.
    ''' </summary>
    Private Const ExtraRootName   As String = "EXTRA"
    ''' <summary>
    ''' Node Names for the two roots. Ordinary nodes are named with their family Idx, so these
    ''' non-numeric keys never match a saved family Name in Find. They also make Integer.TryParse
    ''' fail in OnNodeSelected, so selecting the ALI root lists nothing.
    ''' </summary>
    Private Const AliRootKey As String = "__ALI_ROOT__"
    Private Const ExtraRootKey    As String = "__EXTRA_ROOT__"

    ''' <summary>
    ''' Results read by the caller. They are set when a row is selected and cleared when the
    ''' selection is lost. SelectedDwgPath is the 2D block path already combined with
    ''' BlocksBasePath.
    ''' </summary>
    Public Property SelectedDwgPath    As String  = String.Empty
    Public Property SelectedDwg3DPath  As String  = String.Empty
    Public Property SelectedModello    As String  = String.Empty
    Public Property SelectedArticoloIdx As Integer = 0

    ''' <summary>
    ''' Every article loaded by LoadTree, reused by ALI node selection and by the search box. It
    ''' stays Nothing if loading was skipped or failed, and both of those users check for that and
    ''' show nothing.
    ''' </summary>
    Private _allArticoli As List(Of ArticoloInfo)

    ''' <summary>
    ''' Context menu of the last right-clicked EXTRA node, kept in a field so the next right-click
    ''' and form disposal can free it.
    ''' </summary>
    Private _nodeMenu As ContextMenuStrip

    ' ---------------------------------------------------------------------------
    ' Costruzione
    ' ---------------------------------------------------------------------------

    Public Sub New()
        Text            = MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Title")
        Size            = New Size(980, 580)
        MinimumSize     = New Size(560, 460)
        StartPosition   = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.SizableToolWindow
        BackColor       = Color.FromArgb(40, 40, 55)
        ForeColor       = Color.White

        ' Order matters here: LoadTree fills the TreeView that BuildUI creates, and
        ' RestoreLastSelection searches the nodes that LoadTree adds. Selecting the restored node
        ' raises AfterSelect, so the article list is already filled when the form opens.
        BuildUI()
        LoadTree()
        RestoreLastSelection()
        ' Only the context menu needs this, since it is not in Controls; the form disposes the
        ' controls it contains itself.
        AddHandler Disposed, Sub(s, ev) _nodeMenu?.Dispose()
    End Sub

    ' ---------------------------------------------------------------------------
    ' Costruzione dell'interfaccia
    ' ---------------------------------------------------------------------------

    Private Sub BuildUI()

        ' ---- MenuStrip -----------------------------------------------------------
        _menu = New MenuStrip With {
            .BackColor         = Color.FromArgb(30, 30, 45),
            .ForeColor         = Color.White,
            .Dock              = DockStyle.Top,
            .RenderMode        = ToolStripRenderMode.Professional
        }
        ' The dark color table applies to the menu bar and its drop-downs; the node context menu
        ' sets its own BackColor and ForeColor instead.
        Dim rnd = New ToolStripProfessionalRenderer(New DarkMenuColorTable())
        _menu.Renderer = rnd

        Dim mnuSettings = New ToolStripMenuItem(MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Menu_Settings")) With {
            .ForeColor = Color.White
        }
        Dim mnuDwgPath = New ToolStripMenuItem(MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Menu_DwgPath")) With {
            .ForeColor = Color.White
        }
        ' Both settings items only change base folders stored in AppSettings. The paths and
        ' preview already shown are not recomputed until another row is selected.
        AddHandler mnuDwgPath.Click, AddressOf OnImpostaPercorsoDwg
        Dim mnuImgPath = New ToolStripMenuItem(MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Menu_ImgPath")) With {
            .ForeColor = Color.White
        }
        AddHandler mnuImgPath.Click, AddressOf OnImpostaPercorsoImg

        mnuSettings.DropDownItems.Add(mnuDwgPath)
        mnuSettings.DropDownItems.Add(mnuImgPath)
        _menu.Items.Add(mnuSettings)
        Controls.Add(_menu)
        MainMenuStrip = _menu

        ' ---- TreeView (pannello sinistro) ----------------------------------------
        _tree = New TreeView With {
            .Location      = New Point(8, 38),
            .Size          = New Size(320, 462),
            .Anchor        = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left,
            .BackColor     = Color.FromArgb(45, 45, 60),
            .ForeColor     = Color.White,
            .BorderStyle   = BorderStyle.FixedSingle,
            .HideSelection = False,
            .ShowRootLines = True,
            .ShowLines     = True
        }
        ' AfterSelect drives list filling for every selection, including ones set in code.
        ' NodeMouseClick only handles right-clicks for the EXTRA context menu.
        AddHandler _tree.AfterSelect, AddressOf OnNodeSelected
        AddHandler _tree.NodeMouseClick, AddressOf OnTreeNodeMouseClick

        ' ---- Pannello destro -----------------------------------------------------
        Dim pnlRight = New Panel With {
            .Location    = New Point(336, 38),
            .Size        = New Size(620, 462),
            .Anchor      = AnchorStyles.Top Or AnchorStyles.Bottom Or
                           AnchorStyles.Left Or AnchorStyles.Right,
            .BackColor   = Color.FromArgb(45, 45, 60),
            .BorderStyle = BorderStyle.FixedSingle
        }

        ' Casella di ricerca
        Dim lblSearch = New Label With {
            .Text      = MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Lbl_Search"),
            .Font      = New Font("Segoe UI", 9F, FontStyle.Bold),
            .ForeColor = Color.LightGray,
            .Location  = New Point(8, 10),
            .AutoSize  = True
        }
        _txtSearch = New TextBox With {
            .Location    = New Point(58, 7),
            .Size        = New Size(230, 22),
            .BackColor   = Color.FromArgb(55, 55, 75),
            .ForeColor   = Color.White,
            .BorderStyle = BorderStyle.FixedSingle,
            .Font        = New Font("Segoe UI", 9F)
        }
        ' Shows the match count or a no-results message; it is emptied whenever the list is
        ' refilled from the tree.
        _lblSearchResult = New Label With {
            .Text      = String.Empty,
            .ForeColor = Color.FromArgb(140, 200, 255),
            .Location  = New Point(296, 10),
            .AutoSize  = True,
            .Font      = New Font("Segoe UI", 8F)
        }
        ' Fires on every keystroke and searches the whole cached catalog, not only the family
        ' selected in the tree.
        AddHandler _txtSearch.TextChanged, AddressOf OnSearchChanged

        ' Label e ListView articoli
        Dim lblArt = New Label With {
            .Text      = MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Lbl_Articoli"),
            .Font      = New Font("Segoe UI", 9F, FontStyle.Bold),
            .ForeColor = Color.LightGray,
            .Location  = New Point(8, 38),
            .AutoSize  = True
        }
        ' Single selection only, so OnArticleSelected can treat SelectedItems(0) as the one chosen
        ' row.
        _listArticoli = New ListView With {
            .Location      = New Point(8, 58),
            .Size          = New Size(600, 148),
            .Anchor        = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .BackColor     = Color.FromArgb(35, 35, 50),
            .ForeColor     = Color.White,
            .BorderStyle   = BorderStyle.FixedSingle,
            .View          = View.Details,
            .FullRowSelect = True,
            .MultiSelect   = False,
            .HeaderStyle   = ColumnHeaderStyle.Nonclickable
        }
        ' Column order must match the SubItems order in PopulateList: model, description
        ' (DbItaliano), brand, supplier.
        _listArticoli.Columns.Add(MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Col_Modello"), 120)
        _listArticoli.Columns.Add(MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Col_Descrizione"), 280)
        _listArticoli.Columns.Add(MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Col_Marca"), 100)
        _listArticoli.Columns.Add(MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Col_Fornitore"), 100)
        AddHandler _listArticoli.SelectedIndexChanged, AddressOf OnArticleSelected
        ' A double-click acts as Insert only when _btnOk is enabled, which happens only after
        ' selecting a row that has a 2D block name.
        AddHandler _listArticoli.DoubleClick, Sub(s, ev)
                                                  If _btnOk.Enabled Then
                                                      DialogResult = DialogResult.OK
                                                      Close()
                                                  End If
                                              End Sub

        ' Preview immagine
        _picPreview = New PictureBox With {
            .Location    = New Point(8, 214),
            .Size        = New Size(185, 155),
            .Anchor      = AnchorStyles.Top Or AnchorStyles.Left,
            .BackColor   = Color.FromArgb(28, 28, 40),
            .BorderStyle = BorderStyle.FixedSingle,
            .SizeMode    = PictureBoxSizeMode.Zoom
        }

        ' Etichette info articolo
        Dim dataW As Integer = pnlRight.Width - 200 - 8
        ' One Font instance is shared by the four data labels. The labels sit 28 pixels apart from
        ' y 214, starting at x 200, just right of the 185-pixel preview that begins at x 8.
        Dim fLbl  As New Font("Segoe UI", 8F)
        Dim fVal  As Color = Color.FromArgb(160, 200, 255)
        Dim fCap  As Color = Color.White

        ' Width is dataW = 620 - 200 - 8 = 412, so each label ends 8 pixels short of the panel's
        ' right edge. The label's ForeColor comes from the fCap argument, so these labels render
        ' white.
        _lblDimensioni = MakeDataLabel(200, 214, dataW, fVal, fCap, fLbl, MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Field_Dimensioni"))
        _lblKwatt      = MakeDataLabel(200, 242, dataW, fVal, fCap, fLbl, MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Field_Kwatt"))
        _lblKcal       = MakeDataLabel(200, 270, dataW, fVal, fCap, fLbl, MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Field_Kcal"))
        _lblPeso       = MakeDataLabel(200, 298, dataW, fVal, fCap, fLbl, MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Field_Peso"))

        ' Shows the selected model; it is anchored to the bottom so it moves down with the panel
        ' when the form grows.
        _lblDesc = New Label With {
            .Text       = String.Empty,
            .ForeColor  = Color.White,
            .Location   = New Point(8, 377),
            .Size       = New Size(600, 40),
            .Anchor     = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right,
            .Font       = New Font("Segoe UI", 9F)
        }
        ' Shows the resolved 2D block path under a localized heading, on two lines.
        _lblPath = New Label With {
            .Text      = String.Empty,
            .ForeColor = Color.FromArgb(140, 200, 255),
            .Location  = New Point(8, 420),
            .Size      = New Size(600, 36),
            .Anchor    = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right,
            .Font      = New Font("Segoe UI", 7.5F)
        }

        ' All of these controls live inside pnlRight, so their Locations are relative to the
        ' panel, not to the form.
        pnlRight.Controls.AddRange(New Control() {lblSearch, _txtSearch, _lblSearchResult,
                                    lblArt, _listArticoli, _picPreview,
                                    _lblDimensioni, _lblKwatt, _lblKcal, _lblPeso,
                                    _lblDesc, _lblPath})

        ' ---- Pulsanti Ok / Annulla -----------------------------------------------
        _btnOk = New Button With {
            .Text         = MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Btn_Insert"),
            .Size         = New Size(95, 30),
            .Anchor       = AnchorStyles.Bottom Or AnchorStyles.Right,
            .FlatStyle    = FlatStyle.Flat,
            .BackColor    = Color.FromArgb(55, 95, 145),
            .ForeColor    = Color.White,
            .DialogResult = DialogResult.OK,
            .Enabled      = False
        }
        _btnCancel = New Button With {
            .Text         = MiniCAD.Localization.Loc.T("Common_Cancel"),
            .Size         = New Size(95, 30),
            .Anchor       = AnchorStyles.Bottom Or AnchorStyles.Right,
            .FlatStyle    = FlatStyle.Flat,
            .BackColor    = Color.FromArgb(80, 55, 55),
            .ForeColor    = Color.White,
            .DialogResult = DialogResult.Cancel
        }
        For Each btn In New Button() {_btnOk, _btnCancel}
            btn.FlatAppearance.BorderColor = Color.FromArgb(80, 100, 130)
        Next
        ' Enter triggers _btnOk only while it is enabled, and Esc triggers Cancel. Both buttons
        ' carry their own DialogResult, so neither needs a Click handler to close the dialog.
        AcceptButton = _btnOk
        CancelButton = _btnCancel

        ' A disabled flat button draws its caption in the system grey text color against the dark
        ' background. This handler redraws the caption in white, centered, over it whenever the
        ' button is disabled.
        AddHandler _btnOk.Paint, Sub(s, ev)
                                     If Not _btnOk.Enabled Then
                                         Using sf As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                                             ev.Graphics.DrawString(_btnOk.Text, _btnOk.Font, Brushes.White, _btnOk.ClientRectangle, sf)
                                         End Using
                                     End If
                                 End Sub

        ' Positions are recomputed from ClientSize. Cancel at width - 103 leaves an 8-pixel right
        ' margin for its 95-pixel width, OK at width - 204 ends 6 pixels left of Cancel, and
        ' height - 38 leaves 8 pixels below the 30-pixel height.
        AddHandler Resize, Sub(s, ev)
                               _btnCancel.Location = New Point(ClientSize.Width - 103, ClientSize.Height - 38)
                               _btnOk.Location = New Point(ClientSize.Width - 204, ClientSize.Height - 38)
                           End Sub

        Controls.AddRange(New Control() {_tree, pnlRight, _btnOk, _btnCancel})
        ' The same placement is applied once here, because Resize has not fired yet for the
        ' current size.
        _btnCancel.Location = New Point(ClientSize.Width - 103, ClientSize.Height - 38)
        _btnOk.Location = New Point(ClientSize.Width - 204, ClientSize.Height - 38)
    End Sub

    ''' <summary>Crea una Label dati con il caption indicato.</summary>
    Private Shared Function MakeDataLabel(x As Integer, y As Integer, w As Integer,
                                          captionColor As Color, valueColor As Color,
                                          f As Font, caption As String) As Label
        ' The initial text is the caption plus a dash, the same form SetDataField writes for an
        ' empty value. Later updates pass the caption in again rather than reading it back from
        ' Tag.
        Return New Label With {
            .Location    = New Point(x, y),
            .Size        = New Size(w, 26),
            .Font        = f,
            .ForeColor   = valueColor,
            .BackColor   = Color.Transparent,
            .Text        = caption & " —",
            .Tag         = caption
        }
    End Function

    ''' <summary>Aggiorna una Label dati con il formato "Caption valore".</summary>
    Private Shared Sub SetDataField(lbl As Label, caption As String, value As String)
        ' Empty and whitespace-only values both show as a dash. For example, caption C with value
        ' "  " gives "C —", and with "12" gives "C 12".
        lbl.Text = caption & " " & If(String.IsNullOrWhiteSpace(value), "—", value)
    End Sub

    ''' <summary>
    ''' Puts all four data labels back to their dash state, using the same localization keys as
    ''' BuildUI so the captions stay identical.
    ''' </summary>
    Private Sub ClearDataFields()
        SetDataField(_lblDimensioni, MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Field_Dimensioni"), String.Empty)
        SetDataField(_lblKwatt,      MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Field_Kwatt"),      String.Empty)
        SetDataField(_lblKcal,       MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Field_Kcal"),       String.Empty)
        SetDataField(_lblPeso,       MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Field_Peso"),       String.Empty)
    End Sub

    ' ---------------------------------------------------------------------------
    ' Caricamento dal database
    ' ---------------------------------------------------------------------------

    Private Sub LoadTree()
        ' The mode is read once, so the configuration check and the load below use the same
        ' source. A missing URL or connection string shows a warning and leaves the tree empty and
        ' _allArticoli Nothing.
        Dim useApi = AppSettings.AsOfferteUsesApi
        If useApi Then
            If String.IsNullOrWhiteSpace(AppSettings.AsOfferteApiBaseUrl) Then
                MessageBox.Show(MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Msg_ConnectionNotConfigured"),
                                MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Title_AcadSelector"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
        ElseIf String.IsNullOrWhiteSpace(AppSettings.AsOfferteConnectionString) Then
            MessageBox.Show(MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Msg_ConnectionNotConfigured"),
                            MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Title_AcadSelector"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Try
            Dim famiglie As List(Of FamigliaInfo)

            If useApi Then
                ' Every API call in this form passes the current license's ApiKey, TableName and
                ' CodiceCliente along with the base URL.
                Dim lic = LicenseGate.CurrentLicense
                Dim famApi  = AcadSelectorApiClient.GetFamiglie(AppSettings.AsOfferteApiBaseUrl,
                                                                 lic.ApiKey, lic.TableName, lic.CodiceCliente)
                ' API families are mapped field by field, with Italiano becoming Descrizione.
                famiglie = famApi.Select(Function(f) New FamigliaInfo With
                    {.Idx = f.Idx, .Father = f.Father, .Descrizione = f.Italiano}).ToList()

                ' The whole article list is fetched once and kept in _allArticoli for ALI node
                ' filtering and for search.
                Dim artApi = AcadSelectorApiClient.GetArticoli(AppSettings.AsOfferteApiBaseUrl,
                                                                lic.ApiKey, lic.TableName, lic.CodiceCliente)
                _allArticoli = artApi.Select(Function(a) ToArticoloInfo(a)).ToList()
                LoadTreeBody(famiglie)
            Else
                ' The SQL path uses one connection for both queries and builds the tree inside the
                ' Using block, so the connection closes as soon as both lists are read.
                Using conn As New SqlConnection(AppSettings.AsOfferteConnectionString)
                    conn.Open()
                    famiglie     = GetFamiglie(conn)
                    _allArticoli = GetArticoli(conn)
                    LoadTreeBody(famiglie)
                End Using
            End If

        Catch ex As SqlException
            ' SQL Server errors get their own message; any other failure, including API errors,
            ' falls to the general handler below. Because LoadTreeBody clears the nodes only after
            ' both lists are fetched, a fetch failure leaves the tree as it was.
            MessageBox.Show(MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Err_SqlServer", ex.Message),
                            MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Title_AcadSelector"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Exception
            MessageBox.Show(MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Err_LoadCatalog", ex.Message),
                            MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Title_AcadSelector"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Maps an API article to the local shape; the API's Immagine becomes ImgPath, and the other
    ''' fields keep their names.
    ''' </summary>
    Private Shared Function ToArticoloInfo(a As AcadSelectorArticolo) As ArticoloInfo
        Return New ArticoloInfo With {
            .Idx        = a.Idx,
            .Father     = a.Father,
            .Modello    = a.Modello,
            .DbItaliano = a.DbItaliano,
            .Marca      = a.Marca,
            .Fornitore  = a.Fornitore,
            .AcadBlk2D  = a.AcadBlk2D,
            .AcadBlk3D  = a.AcadBlk3D,
            .ImgPath    = a.Immagine,
            .Dimensioni = a.Dimensioni,
            .Kwatt      = a.Kwatt,
            .Kcal       = a.Kcal,
            .Peso       = a.Peso
        }
    End Function

    ''' <summary>Popola l'albero (ALI + EXTRA) dalle famiglie già recuperate.</summary>
    Private Sub LoadTreeBody(famiglie As List(Of FamigliaInfo))
        ' Top-level families (Father 0) become children of the ALI root, sorted case-insensitively
        ' by description. For example, "beta" and "Alfa" become "Alfa", "beta".
        Dim rootLevel As New List(Of FamigliaInfo)
        For Each f In famiglie
            If f.Father = 0 Then rootLevel.Add(f)
        Next
        rootLevel.Sort(Function(a, b) String.Compare(a.Descrizione, b.Descrizione,
                                                      StringComparison.OrdinalIgnoreCase))

        ' BeginUpdate and EndUpdate suppress repainting while every node is cleared and rebuilt.
        ' Clearing also drops the previous selection, which is not restored after a rebuild.
        _tree.BeginUpdate()
        _tree.Nodes.Clear()

        ' The ALI root holds every family reachable from Father 0.
        Dim ali = New TreeNode(AppSettings.AsOfferteRootName) With {
            .Name = AliRootKey,
            .Tag  = New NodeTag With {.Branch = BranchKind.Ali, .IsRoot = True}
        }
        For Each f In rootLevel
            ' The node Name is the family Idx as text. RestoreLastSelection finds nodes by it, and
            ' OnNodeSelected parses it back to filter articles.
            Dim n As New TreeNode(f.Descrizione) With {
                .Name = f.Idx.ToString(),
                .Tag  = New NodeTag With {.Branch = BranchKind.Ali, .FamigliaIdx = f.Idx}
            }
            ' Builds the whole subtree below this family before the node is attached.
            AddChildNodes(n, f.Idx, famiglie, BranchKind.Ali)
            ali.Nodes.Add(n)
        Next
        _tree.Nodes.Add(ali)

        ' The EXTRA root has FamigliaIdx -1, so AddChildNodes gathers exactly the families whose
        ' Father is -1. A family whose Father is not 0, -1 or an existing Idx appears in neither
        ' branch.
        Dim extra = New TreeNode(ExtraRootName) With {
            .Name = ExtraRootKey,
            .Tag  = New NodeTag With {.Branch = BranchKind.Extra, .IsRoot = True, .FamigliaIdx = -1}
        }
        AddChildNodes(extra, -1, famiglie, BranchKind.Extra)
        _tree.Nodes.Add(extra)

        _tree.EndUpdate()
        ' Only the two roots are expanded; deeper levels start collapsed unless a restored
        ' selection calls EnsureVisible.
        ali.Expand()
        extra.Expand()
    End Sub

    ''' <summary>
    ''' A null Father becomes 0, turning parentless rows into ALI top-level families. The tree order
    ''' comes from the sorts in LoadTreeBody and AddChildNodes, not from the ORDER BY here.
    ''' </summary>
    Private Shared Function GetFamiglie(conn As SqlConnection) As List(Of FamigliaInfo)
        Dim famiglie As New List(Of FamigliaInfo)
        Using cmd As New SqlCommand(
                "SELECT Idx, COALESCE(Father, 0) AS Father, " &
                "COALESCE(Italiano, '') AS Italiano " &
                "FROM Famiglie ORDER BY Italiano", conn)
            Using r = cmd.ExecuteReader()
                While r.Read()
                    Dim f = New FamigliaInfo
                    f.Idx         = CInt(r("Idx"))
                    f.Father      = CInt(r("Father"))
                    ' Descriptions are trimmed so stray spaces in the table do not affect display
                    ' or sort order.
                    f.Descrizione = r("Italiano").ToString().Trim()
                    famiglie.Add(f)
                End While
            End Using
        End Using
        Return famiglie
    End Function

    Private Shared Function GetArticoli(conn As SqlConnection) As List(Of ArticoloInfo)
        Dim arts As New List(Of ArticoloInfo)
        ' Only articles with a non-empty AcadBlk2D are loaded, so the cache, ALI lists and search
        ' results hold only insertable articles. Numeric data columns are cast to text so every
        ' field can be read with ToString. Rows arrive ordered by Sequenza then Modello, and
        ' filtering later keeps that order.
        Using cmd As New SqlCommand(
                "SELECT Idx, COALESCE(Father, 0) AS Father, " &
                "COALESCE(Modello,     '')  AS Modello, " &
                "COALESCE(db_Italiano, '')  AS DbItaliano, " &
                "COALESCE(Marca,       '')  AS Marca, " &
                "COALESCE(Fornitore,   '')  AS Fornitore, " &
                "COALESCE(AcadBlk2D, '')  AS AcadBlk2D, " &
                "COALESCE(AcadBlk3D, '')  AS AcadBlk3D, " &
                "COALESCE(Immagine,  '')  AS Immagine, " &
                "COALESCE(CAST(Dimensioni AS nvarchar(50)), '') AS Dimensioni, " &
                "COALESCE(CAST(Kwatt      AS nvarchar(20)), '') AS Kwatt, " &
                "COALESCE(CAST(Kcal       AS nvarchar(20)), '') AS Kcal, " &
                "COALESCE(CAST(Peso       AS nvarchar(20)), '') AS Peso " &
                "FROM Articoli " &
                "WHERE COALESCE(AcadBlk2D, '') <> '' " &
                "ORDER BY Sequenza, Modello", conn)
            Using r = cmd.ExecuteReader()
                While r.Read()
                    Dim a = New ArticoloInfo
                    a.Idx        = CInt(r("Idx"))
                    a.Father     = CInt(r("Father"))
                    a.Modello    = r("Modello").ToString().Trim()
                    a.DbItaliano = r("DbItaliano").ToString().Trim()
                    a.Marca      = r("Marca").ToString().Trim()
                    a.Fornitore  = r("Fornitore").ToString().Trim()
                    a.AcadBlk2D  = r("AcadBlk2D").ToString().Trim()
                    a.AcadBlk3D  = r("AcadBlk3D").ToString().Trim()
                    a.ImgPath    = r("Immagine").ToString().Trim()
                    a.Dimensioni = r("Dimensioni").ToString().Trim()
                    a.Kwatt      = r("Kwatt").ToString().Trim()
                    a.Kcal       = r("Kcal").ToString().Trim()
                    a.Peso       = r("Peso").ToString().Trim()
                    arts.Add(a)
                End While
            End Using
        End Using
        Return arts
    End Function

    ''' <summary>
    ''' Recursively adds, under parent, every family whose Father equals parentIdx, each tagged with
    ''' the given branch and sorted by description. Each level rescans the full list. The recursion
    ''' follows Father links downward without tracking visited nodes, so those links are expected to
    ''' form a tree.
    ''' </summary>
    Private Shared Sub AddChildNodes(parent As TreeNode, parentIdx As Integer,
                                     famiglie As List(Of FamigliaInfo),
                                     branch As BranchKind)
        Dim children As New List(Of FamigliaInfo)
        For Each f In famiglie
            If f.Father = parentIdx Then children.Add(f)
        Next
        children.Sort(Function(a, b) String.Compare(a.Descrizione, b.Descrizione,
                                                      StringComparison.OrdinalIgnoreCase))
        For Each f In children
            Dim n As New TreeNode(f.Descrizione) With {
                .Name = f.Idx.ToString(),
                .Tag  = New NodeTag With {.Branch = branch, .FamigliaIdx = f.Idx}
            }
            AddChildNodes(n, f.Idx, famiglie, branch)
            parent.Nodes.Add(n)
        Next
    End Sub

    ' ---------------------------------------------------------------------------
    ' Interazione
    ' ---------------------------------------------------------------------------

    Private Sub RestoreLastSelection()
        ' Because the node Name is the family Idx, Find with searchAllChildren True locates the
        ' saved family at any depth, and only the first match is used. An empty setting, or an Idx
        ' no longer present, leaves nothing selected.
        Dim saved = AppSettings.AsOfferteLastNodeID
        If String.IsNullOrEmpty(saved) Then Return
        Dim nodes = _tree.Nodes.Find(saved, True)
        If nodes.Length > 0 Then
            Dim n = nodes(0)
            ' Expands the node's ancestors and scrolls so the restored selection is visible.
            n.EnsureVisible()
            ' Setting SelectedNode raises AfterSelect, which fills the list and saves the same
            ' Name again.
            _tree.SelectedNode = n
        End If
    End Sub

    ''' <summary>
    ''' While a search query is present, node changes leave the search results in place;
    ''' OnSearchChanged calls back here once the query is cleared.
    ''' </summary>
    Private Sub OnNodeSelected(sender As Object, e As TreeViewEventArgs)
        ' Aggiorna la lista solo se la casella di ricerca è vuota
        If String.IsNullOrWhiteSpace(_txtSearch?.Text) Then
            ' Clears the previous family's rows, preview, fields and 2D/3D paths, and disables
            ' Insert before the new list is filled.
            _listArticoli.Items.Clear()
            ClearPreview()
            ClearDataFields()
            _lblDesc.Text  = String.Empty
            _lblPath.Text  = String.Empty
            SelectedDwgPath    = String.Empty
            SelectedDwg3DPath  = String.Empty
            _btnOk.Enabled     = False
            _lblSearchResult.Text = String.Empty

            ' salva l'ultimo percorso selezionato (salta la root stessa)
            Dim tag = TryCast(e.Node?.Tag, NodeTag)
            ' Roots are never saved, so after selecting a root the form reopens on the last
            ' ordinary node selected.
            If e.Node IsNot Nothing Then
                If tag Is Nothing OrElse Not tag.IsRoot Then
                    AppSettings.SaveAsOfferteLastNodeID(e.Node.Name)
                End If
            End If

            Dim fatherIdx As Integer
            ' EXTRA nodes are listed from a fresh query each time, while ALI nodes are filtered
            ' from the cache. The EXTRA root, with FamigliaIdx -1, lists nothing.
            If tag IsNot Nothing AndAlso tag.Branch = BranchKind.Extra Then
                If tag.FamigliaIdx > 0 Then
                    PopulateList(LoadArticoliByFather(tag.FamigliaIdx))
                End If
            ElseIf Integer.TryParse(e.Node?.Name, fatherIdx) AndAlso _allArticoli IsNot Nothing Then
                Dim arts As New List(Of ArticoloInfo)
                For Each a In _allArticoli
                    If a.Father = fatherIdx Then arts.Add(a)
                Next
                PopulateList(arts)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fetches one family's articles directly from the source. On the SQL path there is no
    ''' non-empty AcadBlk2D filter, so EXTRA lists can contain rows for which Insert stays disabled.
    ''' </summary>
    Private Shared Function LoadArticoliByFather(father As Integer) As List(Of ArticoloInfo)
        Dim arts As New List(Of ArticoloInfo)
        ' Any failure, from connecting to reading, is reported in a message, and the rows read so
        ' far are returned, possibly none.
        Try
            If AppSettings.AsOfferteUsesApi Then
                Dim lic = LicenseGate.CurrentLicense
                Dim listaApi = AcadSelectorApiClient.GetArticoliByFather(
                                        AppSettings.AsOfferteApiBaseUrl,
                                        lic.ApiKey, lic.TableName, lic.CodiceCliente, father)
                ' API results go through ToArticoloInfo, the same mapping used for the full
                ' catalog load.
                For Each a In listaApi
                    arts.Add(ToArticoloInfo(a))
                Next
                Return arts
            End If

            Using conn As New SqlConnection(AppSettings.AsOfferteConnectionString)
                conn.Open()
                Using cmd As New SqlCommand(
                        "SELECT Idx, COALESCE(Father, 0) AS Father, " &
                        "COALESCE(Modello,     '')  AS Modello, " &
                        "COALESCE(db_Italiano, '')  AS DbItaliano, " &
                        "COALESCE(Marca,       '')  AS Marca, " &
                        "COALESCE(Fornitore,   '')  AS Fornitore, " &
                        "COALESCE(AcadBlk2D, '')  AS AcadBlk2D, " &
                        "COALESCE(AcadBlk3D, '')  AS AcadBlk3D, " &
                        "COALESCE(Immagine,  '')  AS Immagine, " &
                        "COALESCE(CAST(Dimensioni AS nvarchar(50)), '') AS Dimensioni, " &
                        "COALESCE(CAST(Kwatt      AS nvarchar(20)), '') AS Kwatt, " &
                        "COALESCE(CAST(Kcal       AS nvarchar(20)), '') AS Kcal, " &
                        "COALESCE(CAST(Peso       AS nvarchar(20)), '') AS Peso " &
                        "FROM Articoli WHERE Father = @f " &
                        "ORDER BY Sequenza, Modello", conn)
                    ' The family index is passed as a parameter rather than concatenated into the
                    ' SQL text.
                    cmd.Parameters.AddWithValue("@f", father)
                    Using r = cmd.ExecuteReader()
                        While r.Read()
                            Dim a = New ArticoloInfo
                            a.Idx        = CInt(r("Idx"))
                            a.Father     = CInt(r("Father"))
                            a.Modello    = r("Modello").ToString().Trim()
                            a.DbItaliano = r("DbItaliano").ToString().Trim()
                            a.Marca      = r("Marca").ToString().Trim()
                            a.Fornitore  = r("Fornitore").ToString().Trim()
                            a.AcadBlk2D  = r("AcadBlk2D").ToString().Trim()
                            a.AcadBlk3D  = r("AcadBlk3D").ToString().Trim()
                            a.ImgPath    = r("Immagine").ToString().Trim()
                            a.Dimensioni = r("Dimensioni").ToString().Trim()
                            a.Kwatt      = r("Kwatt").ToString().Trim()
                            a.Kcal       = r("Kcal").ToString().Trim()
                            a.Peso       = r("Peso").ToString().Trim()
                            arts.Add(a)
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show(MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Err_LoadCatalog", ex.Message),
                            MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Title_AcadSelector"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return arts
    End Function

    ''' <summary>
    ''' A right-click first selects the node, which raises AfterSelect like a normal click. Only
    ''' then is the menu built, and only for nodes in the EXTRA branch.
    ''' </summary>
    Private Sub OnTreeNodeMouseClick(sender As Object, e As TreeNodeMouseClickEventArgs)
        If e.Button <> MouseButtons.Right Then Return
        _tree.SelectedNode = e.Node
        Dim tag = TryCast(e.Node.Tag, NodeTag)
        If tag Is Nothing OrElse tag.Branch <> BranchKind.Extra Then Return

        ' The previous menu is disposed before being replaced, so only the latest one stays alive.
        _nodeMenu?.Dispose()
        Dim menu As New ContextMenuStrip With {
            .BackColor = Color.FromArgb(40, 40, 58),
            .ForeColor = Color.White
        }
        _nodeMenu = menu
        Dim mNew As New ToolStripMenuItem(MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Menu_NewFolder")) With {.ForeColor = Color.White}
        ' Each handler captures this click's node and tag, so the menu acts on the node it was
        ' opened on even if the selection changes afterwards.
        AddHandler mNew.Click, Sub() CreateExtraFolder(e.Node, tag)
        menu.Items.Add(mNew)
        ' Roots offer only New folder; rename and delete apply to ordinary EXTRA folders.
        If Not tag.IsRoot Then
            Dim mRen As New ToolStripMenuItem(MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Menu_Rename")) With {.ForeColor = Color.White}
            AddHandler mRen.Click, Sub() RenameExtraFolder(e.Node, tag)
            menu.Items.Add(mRen)
            Dim mDel As New ToolStripMenuItem(MiniCAD.Localization.Loc.T("Common_Delete")) With {.ForeColor = Color.White}
            AddHandler mDel.Click, Sub() DeleteExtraFolder(e.Node, tag)
            menu.Items.Add(mDel)
        End If
        ' Shown at the mouse position, converted to tree client coordinates.
        menu.Show(_tree, _tree.PointToClient(Cursor.Position))
    End Sub

    Private Sub CreateExtraFolder(node As TreeNode, tag As NodeTag)
        ' InputBox returns an empty string on Cancel, so Cancel and a blank name both end here
        ' without writing anything.
        Dim nome = InputBox(MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Input_NewFolderPrompt"), MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Input_NewFolderTitle"), "").Trim()
        If String.IsNullOrWhiteSpace(nome) Then Return
        Try
            If AppSettings.AsOfferteUsesApi Then
                Dim lic = LicenseGate.CurrentLicense
                ' The API path sends 0 as the parent when the EXTRA root was clicked. The SQL path
                ' instead takes the root's index from AsOfferteRepository.GetOrCreateExtraRootIdx.
                Dim parentIdx = If(tag.IsRoot, 0, tag.FamigliaIdx)
                AcadSelectorApiClient.CreateExtraFolder(AppSettings.AsOfferteApiBaseUrl,
                                                         lic.ApiKey, lic.TableName, lic.CodiceCliente,
                                                         parentIdx, nome)
            Else
                Using conn As New SqlConnection(AppSettings.AsOfferteConnectionString)
                    conn.Open()
                    Dim parentIdx = If(tag.IsRoot, AsOfferteRepository.GetOrCreateExtraRootIdx(conn), tag.FamigliaIdx)
                    AsOfferteRepository.InsertFamiglia(conn, parentIdx, nome)
                End Using
            End If
            ' On success the whole tree and the article cache are reloaded from the source.
            LoadTree()
        Catch ex As Exception
            MessageBox.Show(MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Err_CreateFolder", ex.Message),
                            MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Title_Extra"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub RenameExtraFolder(node As TreeNode, tag As NodeTag)
        ' The current name is offered as the default; blank or unchanged input returns without a
        ' write.
        Dim nuovoNome = InputBox(MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Input_RenamePrompt"),
                               MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Input_RenameTitle"), node.Text).Trim()
        If String.IsNullOrWhiteSpace(nuovoNome) OrElse nuovoNome = node.Text Then Return
        Try
            If AppSettings.AsOfferteUsesApi Then
                Dim lic = LicenseGate.CurrentLicense
                AcadSelectorApiClient.EditFamiglia(AppSettings.AsOfferteApiBaseUrl,
                                                    lic.ApiKey, lic.TableName, lic.CodiceCliente,
                                                    tag.FamigliaIdx, nuovoNome)
            Else
                Using conn As New SqlConnection(AppSettings.AsOfferteConnectionString)
                    conn.Open()
                    AsOfferteRepository.UpdateFamigliaNome(conn, tag.FamigliaIdx, nuovoNome)
                End Using
            End If
            LoadTree()
        Catch ex As Exception
            MessageBox.Show(MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Err_RenameFolder", ex.Message),
                            MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Title_Extra"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub DeleteExtraFolder(node As TreeNode, tag As NodeTag)
        ' The wording depends on whether the folder has subfolders, because those are deleted
        ' along with it.
        Dim msg = If(node.Nodes.Count > 0,
                     MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Msg_ConfirmDeleteFolderWithChildren", node.Text),
                     MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Msg_ConfirmDeleteFolder", node.Text))
        If MessageBox.Show(msg, MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Title_DeleteFolder"),
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        ' The ids of the folder and all its descendants are sent in one call. For example, folder
        ' 40 with child 41 (which has child 43) and child 42 gives [40, 41, 43, 42].
        Dim ids As New List(Of Integer)
        CollectFamigliaIds(node, ids)
        ' If no positive index was collected, nothing is sent to the source.
        If ids.Count = 0 Then Return
        Try
            If AppSettings.AsOfferteUsesApi Then
                Dim lic = LicenseGate.CurrentLicense
                AcadSelectorApiClient.RemoveFamiglie(AppSettings.AsOfferteApiBaseUrl,
                                                      lic.ApiKey, lic.TableName, lic.CodiceCliente, ids)
            Else
                Using conn As New SqlConnection(AppSettings.AsOfferteConnectionString)
                    conn.Open()
                    AsOfferteRepository.DeleteFamiglie(conn, ids)
                End Using
            End If
            LoadTree()
        Catch ex As Exception
            MessageBox.Show(MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Err_DeleteFolder", ex.Message),
                            MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Title_Extra"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Pre-order walk: a node's own index comes before its children's, and only indexes above zero
    ''' are kept, so the EXTRA root's -1 is skipped.
    ''' </summary>
    Private Shared Sub CollectFamigliaIds(node As TreeNode, ids As List(Of Integer))
        Dim tag = TryCast(node.Tag, NodeTag)
        If tag IsNot Nothing AndAlso tag.FamigliaIdx > 0 Then ids.Add(tag.FamigliaIdx)
        For Each child As TreeNode In node.Nodes
            CollectFamigliaIds(child, ids)
        Next
    End Sub

    Private Sub OnSearchChanged(sender As Object, e As EventArgs)
        ' The query is trimmed, so typing only spaces behaves like an empty box.
        Dim query As String = _txtSearch.Text.Trim()
        ' Clearing the query resets the panel and, if a node is selected, replays its selection to
        ' bring back that family's list.
        If String.IsNullOrEmpty(query) Then
            _listArticoli.Items.Clear()
            ClearPreview()
            ClearDataFields()
            _lblDesc.Text          = String.Empty
            _lblPath.Text          = String.Empty
            SelectedDwgPath        = String.Empty
            _btnOk.Enabled         = False
            _lblSearchResult.Text  = String.Empty
            If _tree.SelectedNode IsNot Nothing Then
                OnNodeSelected(Me, New TreeViewEventArgs(_tree.SelectedNode))
            End If
        ElseIf _allArticoli IsNot Nothing Then
            Dim risultati As New List(Of ArticoloInfo)
            For Each art In _allArticoli
                ' Case-insensitive substring match on model, description, brand or supplier. For
                ' example, query "ab" matches Modello "XAB-10" and Marca "Abc". Results keep the
                ' cached order.
                If art.Modello.IndexOf(query, StringComparison.OrdinalIgnoreCase)    >= 0 OrElse
                   art.DbItaliano.IndexOf(query, StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                   art.Marca.IndexOf(query, StringComparison.OrdinalIgnoreCase)      >= 0 OrElse
                   art.Fornitore.IndexOf(query, StringComparison.OrdinalIgnoreCase)  >= 0 Then
                    risultati.Add(art)
                End If
            Next
            ' The count is passed to the localized format so the label reads, for example, a
            ' found-count message for 3 matches.
            _lblSearchResult.Text = If(risultati.Count = 0,
                MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Search_NoResults"),
                MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Search_FoundCount", risultati.Count))
            PopulateList(risultati)
        End If
    End Sub

    Private Sub OnArticleSelected(sender As Object, e As EventArgs)
        ' Losing the row selection clears every output property and disables Insert, so the dialog
        ' cannot be accepted without a chosen row.
        If _listArticoli.SelectedItems.Count = 0 Then
            ClearPreview()
            ClearDataFields()
            _lblDesc.Text         = String.Empty
            _lblPath.Text         = String.Empty
            SelectedDwgPath       = String.Empty
            SelectedDwg3DPath     = String.Empty
            SelectedModello       = String.Empty
            SelectedArticoloIdx   = 0
            _btnOk.Enabled        = False
            Return
        End If

        ' Rows without an ArticleTag are ignored and leave the previous state unchanged.
        Dim tag = TryCast(_listArticoli.SelectedItems(0).Tag, ArticleTag)
        If tag Is Nothing Then Return

        SelectedArticoloIdx = tag.Idx

        Dim baseBlocks = AppSettings.BlocksBasePath
        ' With no base folder the stored value is used as is; otherwise Path.Combine joins the
        ' two. For example, base C:\Blocks with "forni\f1.dwg" gives C:\Blocks\forni\f1.dwg. A
        ' rooted stored value replaces the base, as Path.Combine does.
        Dim fullPath = If(String.IsNullOrWhiteSpace(baseBlocks), tag.AcadBlk2D,
                                                          Path.Combine(baseBlocks, tag.AcadBlk2D))
        Dim base3D      = AppSettings.Blocks3DBasePath
        Dim fullPath3D  = String.Empty
        ' The 3D path stays empty when the article has no 3D block, rather than becoming the bare
        ' base folder.
        If Not String.IsNullOrWhiteSpace(tag.AcadBlk3D) Then
            fullPath3D = If(String.IsNullOrWhiteSpace(base3D), tag.AcadBlk3D,
                                                              Path.Combine(base3D, tag.AcadBlk3D))
        End If

        _lblDesc.Text     = tag.Modello
        _lblPath.Text     = MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Lbl_Block2DPath") & Environment.NewLine & fullPath
        SelectedDwgPath   = fullPath
        SelectedDwg3DPath = fullPath3D
        SelectedModello   = tag.Modello
        ' Insert depends only on the 2D block name. That name can be blank only for rows from the
        ' per-family query, which skips the AcadBlk2D filter.
        _btnOk.Enabled    = Not String.IsNullOrWhiteSpace(tag.AcadBlk2D)

        SetDataField(_lblDimensioni, MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Field_Dimensioni"), tag.Dimensioni)
        SetDataField(_lblKwatt,      MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Field_Kwatt"),      tag.Kwatt)
        SetDataField(_lblKcal,       MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Field_Kcal"),       tag.Kcal)
        SetDataField(_lblPeso,       MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Field_Peso"),       tag.Peso)

        ' The preview is resolved and loaded last, after the text fields are already updated.
        LoadPreview(tag.ImgPath)
    End Sub

    ''' <summary>
    ''' Replaces all rows with one per article, with Modello as the first column and the sub-items
    ''' in header order. Refilling drops the current row selection. Each row's tag copies every
    ''' field that OnArticleSelected reads.
    ''' </summary>
    Private Sub PopulateList(arts As List(Of ArticoloInfo))
        _listArticoli.BeginUpdate()
        _listArticoli.Items.Clear()
        For Each art In arts
            Dim li As New ListViewItem(art.Modello)
            li.SubItems.Add(art.DbItaliano)
            li.SubItems.Add(art.Marca)
            li.SubItems.Add(art.Fornitore)
            li.Tag = New ArticleTag With {
                .Idx        = art.Idx,
                .Modello    = art.Modello,
                .DbItaliano = art.DbItaliano,
                .Marca      = art.Marca,
                .Fornitore  = art.Fornitore,
                .AcadBlk2D  = art.AcadBlk2D,
                .AcadBlk3D  = art.AcadBlk3D,
                .ImgPath    = art.ImgPath,
                .Dimensioni = art.Dimensioni,
                .Kwatt      = art.Kwatt,
                .Kcal       = art.Kcal,
                .Peso       = art.Peso
            }
            _listArticoli.Items.Add(li)
        Next
        _listArticoli.EndUpdate()
    End Sub

    ''' <summary>
    ''' Resolves the image like block paths, but against ImagesBasePath. A blank path or a missing
    ''' file leaves the preview empty.
    ''' </summary>
    Private Sub LoadPreview(imgRelPath As String)
        ClearPreview()
        If String.IsNullOrWhiteSpace(imgRelPath) Then Return
        Dim baseImg = AppSettings.ImagesBasePath
        Dim imgFull = If(String.IsNullOrWhiteSpace(baseImg), imgRelPath,
                                                        Path.Combine(baseImg, imgRelPath))
        If Not File.Exists(imgFull) Then Return
        ' Any read or decode failure is swallowed, and the preview stays empty.
        Try
            ' Reading all bytes first leaves the file on disk unlocked. The MemoryStream is not
            ' closed here, because Image.FromStream needs its stream open for as long as the image
            ' is used.
            Dim ms = New MemoryStream(File.ReadAllBytes(imgFull))
            _picPreview.Image = Image.FromStream(ms)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Detaches the image before disposing it, so the PictureBox never paints a disposed image.
    ''' When no image is set it only assigns Nothing.
    ''' </summary>
    Private Sub ClearPreview()
        Dim oldImg = _picPreview.Image
        _picPreview.Image = Nothing
        oldImg?.Dispose()
    End Sub

    ''' <summary>
    ''' Opens the folder browser at the current base folder when that folder exists. A confirmed
    ''' choice is saved and affects only paths resolved on the next row selection.
    ''' </summary>
    Private Sub OnImpostaPercorsoDwg(sender As Object, e As EventArgs)
        Using fbd As New FolderBrowserDialog()
            fbd.Description          = MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_FolderDlg_DwgDescription")
            fbd.ShowNewFolderButton  = False
            If Not String.IsNullOrWhiteSpace(AppSettings.BlocksBasePath) AndAlso
               Directory.Exists(AppSettings.BlocksBasePath) Then
                fbd.SelectedPath = AppSettings.BlocksBasePath
            End If
            If fbd.ShowDialog(Me) = DialogResult.OK Then
                AppSettings.SaveBlocksBasePath(fbd.SelectedPath)
                MessageBox.Show(MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Msg_DwgPathUpdated", fbd.SelectedPath),
                                MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Title_Settings"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Same flow for the image base folder; the new folder is used from the next preview load
    ''' onwards.
    ''' </summary>
    Private Sub OnImpostaPercorsoImg(sender As Object, e As EventArgs)
        Using fbd As New FolderBrowserDialog()
            fbd.Description         = MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_FolderDlg_ImgDescription")
            fbd.ShowNewFolderButton = False
            If Not String.IsNullOrWhiteSpace(AppSettings.ImagesBasePath) AndAlso
               Directory.Exists(AppSettings.ImagesBasePath) Then
                fbd.SelectedPath = AppSettings.ImagesBasePath
            End If
            If fbd.ShowDialog(Me) = DialogResult.OK Then
                AppSettings.SaveImagesBasePath(fbd.SelectedPath)
                MessageBox.Show(MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Msg_ImgPathUpdated", fbd.SelectedPath),
                                MiniCAD.Localization.Loc.T("AsOfferteSelectorForm_Title_Settings"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End Using
    End Sub

    ' -----------------------------------------------------------------------
    ' Renderer colori scuri per il menu
    ' -----------------------------------------------------------------------
    Private Class DarkMenuColorTable
        Inherits ProfessionalColorTable

        ''' <summary>
        ''' Hovered and selected items use (65, 65, 90) and pressed items (50, 50, 75). The bar
        ''' gradient matches _menu's (30, 30, 45) BackColor and drop-downs use (40, 40, 58), with
        ''' each gradient's ends equal so they render as flat colors.
        ''' </summary>
        Public Overrides ReadOnly Property MenuItemSelected             As Color
            Get
                Return Color.FromArgb(65, 65, 90)
            End Get
        End Property
        Public Overrides ReadOnly Property MenuItemBorder               As Color
            Get
                Return Color.FromArgb(80, 100, 140)
            End Get
        End Property
        Public Overrides ReadOnly Property MenuBorder                   As Color
            Get
                Return Color.FromArgb(60, 60, 80)
            End Get
        End Property
        Public Overrides ReadOnly Property ToolStripDropDownBackground  As Color
            Get
                Return Color.FromArgb(40, 40, 58)
            End Get
        End Property
        Public Overrides ReadOnly Property ImageMarginGradientBegin     As Color
            Get
                Return Color.FromArgb(40, 40, 58)
            End Get
        End Property
        Public Overrides ReadOnly Property ImageMarginGradientMiddle    As Color
            Get
                Return Color.FromArgb(40, 40, 58)
            End Get
        End Property
        Public Overrides ReadOnly Property ImageMarginGradientEnd       As Color
            Get
                Return Color.FromArgb(40, 40, 58)
            End Get
        End Property
        Public Overrides ReadOnly Property MenuStripGradientBegin      As Color
            Get
                Return Color.FromArgb(30, 30, 45)
            End Get
        End Property
        Public Overrides ReadOnly Property MenuStripGradientEnd        As Color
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
        Public Overrides ReadOnly Property MenuItemPressedGradientBegin As Color
            Get
                Return Color.FromArgb(50, 50, 75)
            End Get
        End Property
        Public Overrides ReadOnly Property MenuItemPressedGradientEnd  As Color
            Get
                Return Color.FromArgb(50, 50, 75)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The branch a node descends from. Only Extra nodes get the context menu and the per-family
    ''' query on selection.
    ''' </summary>
    Private Enum BranchKind
        Ali = 0
        Extra = 1
    End Enum

End Class
End Namespace
