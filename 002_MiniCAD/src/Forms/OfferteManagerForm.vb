' Edits offers in a maximized window, one tab per offer. Each tab has a DevExpress grid bound to a
' flat BindingList of rows, and each row's kind (chapter, column header, article) decides its
' styling, which cells can be edited, and whether it is saved. A chapter owns every row after it
' up to the next chapter, so inserts, drops and pastes go to the end of that section, and saving
' derives each article's chapter and order from list position. Loads and saves use either SQL
' Server or an HTTP API, chosen by AppSettings.AsOfferteUsesApi each time. Deletions of stored
' rows are queued until Save.
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports MiniCAD.Commands
Imports MiniCAD.Drawing
Imports MiniCADLicensing
Imports MiniCAD.Licensing

Namespace MiniCAD.Forms

    ''' <summary>
    ''' Finestra Gestione Offerte: TabControl multi-pagina con GridControl DevExpress.
    ''' Gerarchia: Capitolo / Articoli (Posizione / Modello / Descrizione / Prezzo / Quantità).
    '''
    ''' Layout di ogni tab:
    '''   • Capitolo  : riga verde  — Posizione = nome capitolo (editabile)
    '''   • Header    : riga grigia — "Posizione / Modello / Descrizione"  (non modificabile)
    '''   • Articolo  : riga        — Posizione e Quantità editabili, Modello = Codice R12
    '''
    ''' Barra strumenti: Nuovo · Apri · Salva · Salva con Nome · Stampa
    ''' </summary>
    Friend Class OfferteManagerForm
        Inherits Form

        ' ══════════════════════════════════════════════════════════════
        '  Modello dati riga
        ' ══════════════════════════════════════════════════════════════
        Private Enum OfferRowKind
            Chapter      ' riga capitolo (verde)
            ColumnHeader ' riga intestazione colonne (grigia)
            Article      ' riga voce di perizia
        End Enum

        ''' <summary>
        ''' View model for one grid row. Fields a row kind does not use keep their defaults. A zero
        ''' id marks a row that has never been stored, and both save routines turn such a row into
        ''' an insert instead of an update.
        ''' </summary>
        Private Class OfferRowVm
            Public Property Kind As OfferRowKind
            ''' <summary>
            ''' On article rows SaveTabToDb ignores this value and uses the id of the nearest
            ''' chapter row above it. That is why an article moved under another chapter needs no
            ''' change here to be saved in its new place.
            ''' </summary>
            Public Property ChapterIdx As Integer           ' 0 = nuova riga locale
            ''' <summary>
            ''' Set from the database on load or from the save results. DeleteArticleAt uses it to
            ''' decide whether a removal must be queued, and OnGridDoubleClick refuses to edit while
            ''' it is still zero.
            ''' </summary>
            Public Property ArticoloIdx As Integer          ' 0 = non ancora nel DB
            Public Property Posizione As String = ""        ' nome capitolo o posizione voce
            Public Property Modello As String = ""          ' Codice R12 (solo articoli)
            Public Property Descrizione As String = ""      ' descrizione articolo
            Public Property PrezzoUnitario As Double        ' prezzo unitario (solo articoli)
            ''' <summary>
            ''' An article starts with a quantity of 1. Chapter and header rows also carry 1.0,
            ''' which is why OnCustomColumnDisplayText hides the numeric cells on those rows.
            ''' </summary>
            Public Property Quantita As Double = 1.0        ' quantità (solo articoli)
        End Class

        ' ══════════════════════════════════════════════════════════════
        '  Stato di una tab
        ' ══════════════════════════════════════════════════════════════
        Private Class OfferTabState
            ''' <summary>
            ''' Key that ties a tab to a stored offer. GetOrCreateTab and LoadOfferIntoTab use it to
            ''' keep at most one tab per offer, and Save As repoints it to the newly created copy.
            ''' </summary>
            Public Property OfferIdx As Integer
            Public Property OfferName As String = ""
            ''' <summary>
            ''' The grid's data source, so Add, Insert and Remove here appear in the grid at once.
            ''' The list order is the document order that saving turns into progressive numbers and
            ''' chapter ownership.
            ''' </summary>
            Public Property Rows As New BindingList(Of OfferRowVm)
            ''' <summary>
            ''' Rows removed from the grid that already had a database id. They are held until a
            ''' successful Save applies and clears them, and rows that were never stored are not
            ''' queued.
            ''' </summary>
            Public Property PendingDeletes As New List(Of OfferRowVm)
            Public Property Grid As GridControl
            Public Property View As GridView
            ''' <summary>
            ''' Set by MarkDirty and cleared after a load or a successful save. It drives the "*" on
            ''' the tab header, the prompt in CloseTab and the prompt when the form closes.
            ''' </summary>
            Public Property Dirty As Boolean = False
            Public Property Page As TabPage
        End Class

        ' ── campi membro ─────────────────────────────────────────────────────
        Private _tabs As TabControl
        ''' <summary>
        ''' One entry per open tab. Lookups match on Page or OfferIdx rather than on the tab index,
        ''' so closing a tab does not disturb the other entries.
        ''' </summary>
        Private ReadOnly _tabStates As New List(Of OfferTabState)
        ''' <summary>
        ''' A 50 px button plus the 8 px step in BuildUI gives 58 px per button. The 62 px toolbar
        ''' leaves 6 px above and 6 px below each button.
        ''' </summary>
        Private Const ToolBtnSize As Integer = 50   ' dimensioni standard pulsanti toolbar (px)

        ' ══════════════════════════════════════════════════════════════════════
        '  Clipboard interno e stato drag-and-drop
        ' ══════════════════════════════════════════════════════════════════════
        ' ── Snapshot di una riga ─────────────────────────────────────────────
        Private Class ClipboardRow
            ''' <summary>
            ''' Copies values only and never ids, so every pasted row counts as new and is inserted
            ''' on the next save, even when it came from a stored row.
            ''' </summary>
            Public Property Kind         As OfferRowKind
            Public Property Posizione    As String = ""
            Public Property Modello      As String = ""
            Public Property Descrizione  As String = ""
            Public Property PrezzoUnitario As Double
            Public Property Quantita     As Double = 1.0
        End Class

        ' ── Clipboard interno (persiste finché si chiude il programma) ───────
        Private ReadOnly _rowClipboard As New List(Of ClipboardRow)

        ' ── Stato drag interno al grid ───────────────────────────────────────
        Private _dragCandidateRow   As OfferRowVm
        ''' <summary>
        ''' These fields are set on a left mouse-down over an article row. They are cleared when a
        ''' drag actually starts and again at the start of every mouse-down, so an old press can
        ''' never start a drag later.
        ''' </summary>
        Private _dragCandidateState As OfferTabState
        ''' <summary>
        ''' Stored in grid client coordinates. OnGridMouseMove centres the drag dead zone on this
        ''' point.
        ''' </summary>
        Private _dragStartPoint     As Point

        ' ── Payload trasferito con DoDragDrop ────────────────────────────────
        Private Class RowDragPayload
            ''' <summary>
            ''' Carries the source tab along with the row, so a drop in a different tab's grid can
            ''' remove the row from the list that really holds it.
            ''' </summary>
            Public Property SourceState As OfferTabState
            Public Property Row         As OfferRowVm
        End Class

        ' ── Costruttore ──────────────────────────────────────────────────────
        Public Sub New()
            Text = MiniCAD.Localization.Loc.T("OfferteManagerForm_Title")
            WindowState = FormWindowState.Maximized
            StartPosition = FormStartPosition.CenterScreen
            BackColor = Color.FromArgb(40, 40, 55)
            ForeColor = Color.White
            MinimumSize = New Size(900, 600)
            ' No tab exists yet at this point; tabs appear only through GetOrCreateTab when an
            ' offer is created or opened.
            BuildUI()
        End Sub

        ' ══════════════════════════════════════════════════════════════
        '  Costruzione UI
        ' ══════════════════════════════════════════════════════════════
        Private Sub BuildUI()

            ' ── TabControl ────────────────────────────────────────────────
            _tabs = New TabControl With {
                .Dock = DockStyle.Fill,
                .DrawMode = TabDrawMode.OwnerDrawFixed,
                .ItemSize = New Size(170, 28),
                .Padding = New Point(10, 4)
            }
            ' The tab strip is owner-drawn so that OnDrawTabItem can add the unsaved marker. Right
            ' clicks on the strip go to OnTabsMouseUp, which offers to close the tab.
            AddHandler _tabs.DrawItem, AddressOf OnDrawTabItem
            AddHandler _tabs.MouseUp, AddressOf OnTabsMouseUp
            Controls.Add(_tabs)

            ' ── Toolbar ───────────────────────────────────────────────────
            Dim toolbar As New Panel With {
                .Dock = DockStyle.Top,
                .Height = 62,
                .BackColor = Color.FromArgb(45, 45, 45)
            }

            Dim tt As New ToolTip With {.InitialDelay = 400}

            ' Icons are read from Resources\Icons under the application folder. A missing or
            ' unreadable file leaves that button without an image instead of stopping the form
            ' from opening.
            Dim iconsDir = System.IO.Path.Combine(
                Application.StartupPath, "Resources", "Icons")

            ' Icone dei pulsanti della toolbar.
            Dim imgNew        = LoadIconImage(iconsDir, "New.png")
            Dim imgOpen       = LoadIconImage(iconsDir, "OpenFile.png")
            Dim imgSave       = LoadIconImage(iconsDir, "Save.png")
            Dim imgSaveAs     = LoadIconImage(iconsDir, "SaveAs.png")
            Dim imgPrint      = LoadIconImage(iconsDir, "Print.png")
            Dim baseColor = Color.FromArgb(60, 60, 60)
            ' x starts at 8 and each button advances it by 58 px, so the five buttons sit at x =
            ' 8, 66, 124, 182 and 240.
            Dim x = 8
            AddToolButton(toolbar, tt, x, "Nuovo", MiniCAD.Localization.Loc.T("OfferteManagerForm_Toolbar_New"), AddressOf OnNewOffer, baseColor, imgNew)
            x += 58
            AddToolButton(toolbar, tt, x, "Apri", MiniCAD.Localization.Loc.T("OfferteManagerForm_Toolbar_Open"), AddressOf OnOpenOffer, baseColor, imgOpen)
            x += 58
            AddToolButton(toolbar, tt, x, "Salva", MiniCAD.Localization.Loc.T("OfferteManagerForm_Toolbar_Save"), AddressOf OnSave, baseColor, imgSave)
            x += 58
            AddToolButton(toolbar, tt, x, "SalvaConNome", MiniCAD.Localization.Loc.T("OfferteManagerForm_Toolbar_SaveAs"), AddressOf OnSaveAs, baseColor, imgSaveAs)
            x += 58
            AddToolButton(toolbar, tt, x, "Stampa", MiniCAD.Localization.Loc.T("OfferteManagerForm_Toolbar_Print"), AddressOf OnPrintButtonClick, baseColor, imgPrint)

            ' The toolbar is added after the Fill-docked TabControl. WinForms lays out later-added
            ' docked controls first, so the toolbar claims the top strip and the tab control fills
            ' only what remains.
            Controls.Add(toolbar)
        End Sub

        ''' <summary>Carica un'immagine da file; ritorna Nothing se il file non esiste o è corrotto.</summary>
        Private Shared Function LoadIconImage(ByVal dir As String, ByVal fileName As String) As Image
            Dim fullPath = System.IO.Path.Combine(dir, fileName)
            ' The existence check avoids an exception for a missing file. The Catch turns a
            ' corrupt or unsupported image into Nothing, so callers only ever see an image or
            ' Nothing.
            If Not System.IO.File.Exists(fullPath) Then Return Nothing
            Try
                Return Image.FromFile(fullPath)
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>Schiarisce un colore sommando una percentuale del gap verso bianco (0..1).</summary>
        Private Shared Function Lighten(ByVal c As Color, ByVal amount As Single) As Color
            ' Each channel moves the given fraction of its distance toward 255. With the toolbar
            ' base of 60 and amount 0.25, that is 60 + CInt(195 × 0.25 = 48.75) = 109, so the
            ' hover color is (109, 109, 109).
            Dim r = c.R + CInt((255 - c.R) * amount)
            Dim g = c.G + CInt((255 - c.G) * amount)
            Dim b = c.B + CInt((255 - c.B) * amount)
            ' The Math.Min clamps keep FromArgb in range when amount is above 1; for example, 60 +
            ' 195 × 2 = 450 becomes 255. The three-argument FromArgb makes the result fully
            ' opaque.
            Return Color.FromArgb(Math.Min(255, r), Math.Min(255, g), Math.Min(255, b))
        End Function

        ''' <summary>
        ''' Crea e aggiunge un pulsante SquareFlyoutButton nella toolbar.
        ''' Al passaggio del mouse il colore di sfondo viene schiarito rispetto a baseColor.
        ''' </summary>
        Private Shared Sub AddToolButton(
            ByVal toolbar As Panel,
            ByVal tt      As ToolTip,
            ByVal x       As Integer,
            ByVal iconKey As String,
            ByVal tipText As String,
            ByVal handler As EventHandler,
            ByVal baseColor As Color,
            Optional ByVal iconImage As Image = Nothing)

            ' Caption is left empty, so the localized text reaches the user only through the
            ' tooltip set below.
            Dim btn As New SquareFlyoutButton With {
                .IconKey           = iconKey,
                .IconImage         = iconImage,
                .Caption           = "",
                .Size              = New Size(ToolBtnSize, ToolBtnSize),
                .Location          = New Point(x, 6),
                .BackColor         = baseColor,
                .ForeColor         = Color.White,
                .OuterBorderColor  = Color.FromArgb(50, 50, 50),
                .InnerBorderColor  = Color.FromArgb(95, 95, 95)
            }
            tt.SetToolTip(btn, tipText)
            AddHandler btn.Click,      handler
            ' Both hover lambdas capture the original baseColor, so leaving the button restores
            ' the exact starting color instead of lightening again from the current one.
            AddHandler btn.MouseEnter, Sub(s, ev) btn.BackColor = Lighten(baseColor, 0.25F)
            AddHandler btn.MouseLeave, Sub(s, ev) btn.BackColor = baseColor
            toolbar.Controls.Add(btn)
        End Sub

        ' ══════════════════════════════════════════════════════════════
        '  Disegno delle intestazioni tab (OwnerDraw)
        ' ══════════════════════════════════════════════════════════════
        Private Sub OnDrawTabItem(sender As Object, e As DrawItemEventArgs)
            ' The state is found by page and not by index. It can be Nothing, and then the header
            ' is drawn without the unsaved marker.
            Dim page = _tabs.TabPages(e.Index)
            Dim state = _tabStates.Find(Function(t) t.Page Is page)
            Dim selected = (e.Index = _tabs.SelectedIndex)

            Dim bg = If(selected, Color.FromArgb(60, 60, 85), Color.FromArgb(35, 35, 45))
            Using br As New SolidBrush(bg)
                e.Graphics.FillRectangle(br, e.Bounds)
            End Using

            ' MarkDirty invalidates the TabControl, so the " *" suffix appears or disappears on
            ' the next paint right after the flag changes.
            Dim txt = page.Text & If(state IsNot Nothing AndAlso state.Dirty, " *", "")
            Dim fgColor = If(selected, Color.White, Color.LightGray)
            Dim sf As New StringFormat With {.Alignment = StringAlignment.Center,
                                              .LineAlignment = StringAlignment.Center}
            Using br As New SolidBrush(fgColor)
                e.Graphics.DrawString(txt, _tabs.Font, br, e.Bounds, sf)
            End Using
        End Sub

        ' ── Tasto destro su intestazione tab → menu chiudi ──────────────────
        Private Sub OnTabsMouseUp(sender As Object, e As MouseEventArgs)
            ' Only the right button opens the menu. GetTabRect hit-tests each header, so a click
            ' on the empty part of the strip opens nothing.
            If e.Button <> MouseButtons.Right Then Return
            For i = 0 To _tabs.TabPages.Count - 1
                If _tabs.GetTabRect(i).Contains(e.Location) Then
                    Dim page = _tabs.TabPages(i)
                    Dim menu As New ContextMenuStrip With {
                        .BackColor = Color.FromArgb(40, 40, 58),
                        .ForeColor = Color.White
                    }
                    Dim itmClose As New ToolStripMenuItem(MiniCAD.Localization.Loc.T("OfferteManagerForm_Menu_CloseTab")) With {
                        .ForeColor = Color.White
                    }
                    ' The lambda captures the clicked page, so the menu closes that tab even when
                    ' a different tab is selected.
                    AddHandler itmClose.Click, Sub(s, ev) CloseTab(page)
                    menu.Items.Add(itmClose)
                    menu.Show(_tabs, e.Location)
                    Exit For
                End If
            Next
        End Sub

        ' ══════════════════════════════════════════════════════════════
        '  Gestione tab
        ' ══════════════════════════════════════════════════════════════
        Private Function CurrentTabState() As OfferTabState
            ' Returns Nothing when no tab is open, and Save and Save As then do nothing.
            If _tabs.SelectedTab Is Nothing Then Return Nothing
            Return _tabStates.Find(Function(t) t.Page Is _tabs.SelectedTab)
        End Function

        ''' <summary>
        ''' If a tab for this offer already exists, its state is returned with its rows untouched.
        ''' Only LoadOfferIntoTab fills rows after this call, and it checks for an existing tab
        ''' first so rows are never appended twice.
        ''' </summary>
        Private Function GetOrCreateTab(offerIdx As Integer, offerName As String) As OfferTabState
            Dim existing = _tabStates.Find(Function(t) t.OfferIdx = offerIdx)
            If existing IsNot Nothing Then Return existing

            Dim state As New OfferTabState With {.OfferIdx = offerIdx, .OfferName = offerName}
            Dim pg As New TabPage(offerName) With {.BackColor = Color.FromArgb(40, 40, 55)}
            state.Page = pg

            Dim grid As New GridControl() With {.Dock = DockStyle.Fill}
            grid.LookAndFeel.SetSkinStyle("Office 2019 Black")
            Dim view As New GridView(grid)
            grid.MainView = view
            view.OptionsView.ShowGroupPanel = False
            view.OptionsView.ShowIndicator = True
            view.OptionsSelection.EnableAppearanceFocusedCell = False
            view.OptionsView.ShowColumnHeaders = False   ' header mostrato come riga dati speciale
            view.OptionsSelection.MultiSelect = True                        ' selezione multipla
            ' The checkbox selection is what GetSelectedRows returns in CopySelectedRows;
            ' right-click focus alone does not select.
            view.OptionsSelection.MultiSelectMode = GridMultiSelectMode.CheckBoxRowSelect     ' selezione righe tramite checkbox
            view.OptionsView.RowAutoHeight = True                          ' righe con wordwrap
            ' Column auto-population is off, so only the five columns below are shown, and Kind,
            ' ChapterIdx and ArticoloIdx stay hidden.
            view.OptionsBehavior.AutoPopulateColumns = False
            view.OptionsView.ColumnAutoWidth = True

            ' ── Colonne (tutte editabili; le celle non editabili bloccate in ShowingEditor) ──
            Dim colPos As New GridColumn With {
                .FieldName = "Posizione", .Caption = MiniCAD.Localization.Loc.T("OfferteManagerForm_Col_Posizione"),
                .Visible = True, .VisibleIndex = 0, .Width = 90, .MinWidth = 60
            }
            Dim colMod As New GridColumn With {
                .FieldName = "Modello", .Caption = MiniCAD.Localization.Loc.T("OfferteManagerForm_Col_Modello"),
                .Visible = True, .VisibleIndex = 1, .Width = 150, .MinWidth = 90
            }
            Dim colDesc As New GridColumn With {
                .FieldName = "Descrizione", .Caption = MiniCAD.Localization.Loc.T("OfferteManagerForm_Col_Descrizione"),
                .Visible = True, .VisibleIndex = 2, .MinWidth = 140
            }
            Dim colPrezzo As New GridColumn With {
                .FieldName = "PrezzoUnitario", .Caption = MiniCAD.Localization.Loc.T("OfferteManagerForm_Col_PrezzoUnitario"),
                .Visible = True, .VisibleIndex = 3, .Width = 120, .MinWidth = 90
            }
            ' Formatta come numero con 2 decimali (i valori per le righe-header saranno 0 →
            ' OnCustomColumnDisplayText li sovrascrive con il caption testuale).
            colPrezzo.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric
            ' With n2 a price of 12.5 shows as 12.50; the separators follow the current culture.
            colPrezzo.DisplayFormat.FormatString = "n2"
            Dim colQta As New GridColumn With {
                .FieldName = "Quantita", .Caption = MiniCAD.Localization.Loc.T("OfferteManagerForm_Col_Quantita"),
                .Visible = True, .VisibleIndex = 4, .Width = 90, .MinWidth = 70
            }
            colQta.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric
            colQta.DisplayFormat.FormatString = "n2"

            view.Columns.AddRange({colPos, colMod, colDesc, colPrezzo, colQta})

            ' ── Eventi stile / testo righe ────────────────────────────────────
            AddHandler view.RowCellStyle, AddressOf OnRowCellStyle
            AddHandler view.CustomColumnDisplayText, AddressOf OnCustomColumnDisplayText
            AddHandler view.ShowingEditor, AddressOf OnShowingEditor
            ' Any edit to a cell marks the tab dirty. Adding, inserting or removing rows raises no
            ' CellValueChanged, so those paths call MarkDirty themselves.
            AddHandler view.CellValueChanged, Sub(s, ev) MarkDirty(state)
            ' These lambdas capture the tab's state. The shared handlers therefore know which rows
            ' and grid to work on without inspecting the sender.
            AddHandler view.MouseUp, Sub(s, ev) OnGridMouseUp(state, ev)

            ' Doppio click: apre dialog edizione articolo (solo per righe Article)
            AddHandler view.DoubleClick, Sub(s, ev) OnGridDoubleClick(state)

            ' ── Trascinamento righe ───────────────────────────────────────────
            AddHandler view.MouseDown, Sub(s, ev) OnGridMouseDown(state, ev)
            AddHandler view.MouseMove, Sub(s, ev) OnGridMouseMove(state, ev)
            ' AllowDrop lets every tab's grid accept drops, including rows dragged from another
            ' tab's grid.
            grid.AllowDrop = True
            AddHandler grid.DragEnter, AddressOf OnGridDragEnter
            AddHandler grid.DragDrop,  Sub(s, ev) OnGridDragDrop(state, ev)

            ' Later changes to the list need no rebinding. RefreshDataSource is called elsewhere
            ' only where properties of an existing row change, because OfferRowVm raises no change
            ' notifications.
            grid.DataSource = state.Rows

            pg.Controls.Add(grid)
            state.Grid = grid
            state.View = view
            ' The state is registered before the page is added, so any paint of the new tab header
            ' can already find it by page.
            _tabStates.Add(state)
            _tabs.TabPages.Add(pg)
            Return state
        End Function

        ''' <summary>
        ''' Only ever sets the flag; clearing it is left to successful loads and saves. Invalidating
        ''' the whole strip makes OnDrawTabItem redraw the marker.
        ''' </summary>
        Private Sub MarkDirty(state As OfferTabState)
            state.Dirty = True
            _tabs.Invalidate()
        End Sub

        ' ══════════════════════════════════════════════════════════════
        '  Stile righe della griglia
        ' ══════════════════════════════════════════════════════════════
        Private Sub OnRowCellStyle(sender As Object, e As RowCellStyleEventArgs)
            Dim view = TryCast(sender, GridView)
            If view Is Nothing Then Exit Sub
            Dim vm = TryCast(view.GetRow(e.RowHandle), OfferRowVm)
            ' Rows that are not OfferRowVm keep the grid's default look.
            If vm Is Nothing Then Exit Sub

            Dim bg As Color, fg As Color
            Select Case vm.Kind
                Case OfferRowKind.Chapter
                    bg = Color.FromArgb(20, 70, 35)   ' verde scuro
                    fg = Color.White
                    ' Chapter rows use a bold font 2 points larger than the cell's current font,
                    ' so they stand out as section titles.
                    e.Appearance.Font = New Font(e.Appearance.Font.FontFamily, e.Appearance.Font.Size + 2, FontStyle.Bold)
                Case OfferRowKind.ColumnHeader
                    bg = Color.FromArgb(45, 45, 45)   ' grigio scuro
                    fg = Color.Gainsboro
                    e.Appearance.Font = New Font(e.Appearance.Font, FontStyle.Bold)
                Case Else   ' OfferRowKind.Article
                    bg = Color.FromArgb(225, 225, 225)                      ' grigio chiaro
                    fg = Color.Black
            End Select

            e.Appearance.BackColor = bg
            ' Setting BackColor2 to the same color keeps the fill flat instead of blending into a
            ' second color.
            e.Appearance.BackColor2 = bg
            e.Appearance.ForeColor = fg
        End Sub

        ' Sovrascrive il testo delle colonne numeriche (Prezzo/Quantità) sulle righe
        ' capitolo e intestazione, dove il valore interno è 0/vuoto e non significativo:
        '   - Capitolo  → mostra vuoto
        '   - Intestazione → mostra il caption della colonna
        Private Sub OnCustomColumnDisplayText(sender As Object, e As CustomColumnDisplayTextEventArgs)
            If e.Column Is Nothing Then Exit Sub
            ' Only the two numeric columns are rewritten. The text columns of header rows already
            ' hold the column captions set in MakeHeaderRow.
            If e.Column.FieldName <> "PrezzoUnitario" AndAlso e.Column.FieldName <> "Quantita" Then Exit Sub

            Dim view = TryCast(sender, GridView)
            If view Is Nothing Then Exit Sub

            Dim vm = TryCast(view.GetRow(e.ListSourceRowIndex), OfferRowVm)
            If vm Is Nothing Then Exit Sub

            Select Case vm.Kind
                Case OfferRowKind.Chapter
                    ' Without this, a chapter row would show 0.00 for price and 1.00 for its
                    ' default quantity.
                    e.DisplayText = ""
                Case OfferRowKind.ColumnHeader
                    e.DisplayText = If(e.Column.FieldName = "PrezzoUnitario",
                                       MiniCAD.Localization.Loc.T("OfferteManagerForm_Col_PrezzoUnitario"), MiniCAD.Localization.Loc.T("OfferteManagerForm_Col_Quantita"))
            End Select
        End Sub

        ' Blocca l'editing delle celle non editabili (Capitolo: editabile solo la Posizione;
        ' Intestazione: tutto bloccato; Articolo: editabili solo Posizione e Quantità).
        Private Sub OnShowingEditor(sender As Object, e As CancelEventArgs)
            Dim view = TryCast(sender, GridView)
            If view Is Nothing Then Exit Sub
            ' The editor always opens on the focused cell, so the focused row and column decide
            ' whether editing is allowed.
            Dim vm = TryCast(view.GetFocusedRow(), OfferRowVm)
            If vm Is Nothing Then Exit Sub

            Dim field = If(view.FocusedColumn IsNot Nothing, view.FocusedColumn.FieldName, "")
            Select Case vm.Kind
                Case OfferRowKind.Chapter
                    ' Solo Posizione (nome capitolo): editabile. Tutto il resto
                    ' (Modello, Descrizione, Prezzo, Quantità) non modificabile.
                    If field <> "Posizione" Then e.Cancel = True
                Case OfferRowKind.Article
                    ' Modificabili a grid: Posizione e Quantità.
                    ' Modello/Descrizione si modificano via popup (OnGridDoubleClick).
                    ' PrezzoUnitario non modificabile a grid.
                    If field <> "Posizione" AndAlso field <> "Quantita" Then e.Cancel = True
                Case Else
                    ' Column header rows, and any other kind, allow no editing at all.
                    e.Cancel = True
            End Select
        End Sub

        ' Doppio click su riga articolo: apre OfferArticleEditForm per modifica
        ' posizione/modello/descrizione.
        Private Sub OnGridDoubleClick(state As OfferTabState)
            Dim vm = TryCast(state.View.GetFocusedRow(), OfferRowVm)
            ' Only article rows open the editor; a double click on chapter or header rows does
            ' nothing.
            If vm Is Nothing OrElse vm.Kind <> OfferRowKind.Article Then Exit Sub

            ' The editor loads the stored record by ArticoloIdx. A row added or pasted since the
            ' last save has no record yet, so the user is asked to save first.
            If vm.ArticoloIdx <= 0 Then
                MessageBox.Show(
                    MiniCAD.Localization.Loc.T("OfferteManagerForm_Msg_SaveBeforeEditArticle"),
                    MiniCAD.Localization.Loc.T("OfferteManagerForm_Title"),
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information)
                Exit Sub
            End If

            ' CheckPrerequisites shows its own message when it returns False.
            If Not CheckPrerequisites() Then Exit Sub

            ' Carica la riga completa dell'articolo.
            Dim fullRow As OfferteRepository.OfferArticleFullRow = Nothing
            Try
                Cursor.Current = Cursors.WaitCursor
                ' Reads through the HTTP API or opens a short-lived SQL connection, following the
                ' same setting used by every load and save in this form.
                If AppSettings.AsOfferteUsesApi Then
                    Dim lic = LicenseGate.CurrentLicense
                    fullRow = AcadSelectorApiClient.GetArticleFullRow(
                        AppSettings.AsOfferteApiBaseUrl, lic.ApiKey,
                        lic.TableName, lic.CodiceCliente, vm.ArticoloIdx)
                Else
                    Using dbConn As New SqlConnection(AppSettings.AsOfferteConnectionString)
                        dbConn.Open()
                        fullRow = OfferteRepository.GetArticleFullRow(dbConn, vm.ArticoloIdx)
                    End Using
                End If
            Catch ex As Exception
                MessageBox.Show(
                    MiniCAD.Localization.Loc.T("OfferteManagerForm_Msg_LoadError", ex.Message),
                    MiniCAD.Localization.Loc.T("OfferteManagerForm_Title"),
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error)
                Exit Sub
            Finally
                Cursor.Current = Cursors.Default
            End Try

            ' Reached when the chosen source returns no record for the id; the grid row is left
            ' unchanged.
            If fullRow Is Nothing Then
                MessageBox.Show(
                    MiniCAD.Localization.Loc.T("OfferteManagerForm_Msg_ArticleNotFound"),
                    MiniCAD.Localization.Loc.T("OfferteManagerForm_Title"),
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Warning)
                Exit Sub
            End If

            Using dlg As New OfferArticleEditForm(fullRow)
                dlg.ShowDialog(Me)
                ' The deleted row is dropped without being added to PendingDeletes, so the next
                ' Save issues no delete for it.
                If dlg.Deleted Then
                    ' Articolo cancellato dal DB → rimosso anche dalla griglia.
                    state.Rows.Remove(vm)
                    state.Grid.RefreshDataSource()
                    Exit Sub
                End If
                ' Only position, model and description are copied back; price and quantity in the
                ' grid keep their current values.
                If dlg.Saved Then
                    ' Aggiorna la VM con i valori tornati dal form e ricarica.
                    vm.Posizione   = dlg.ResultPosizione
                    vm.Modello     = dlg.ResultModello
                    vm.Descrizione = dlg.ResultDescrizione
                    state.Grid.RefreshDataSource()
                End If
            End Using
        End Sub

        ' ══════════════════════════════════════════════════════════════
        '  Operazioni sulle righe
        ' ══════════════════════════════════════════════════════════════
        Private Shared Function MakeHeaderRow() As OfferRowVm
            ' Header rows carry the captions in the text columns and default numbers in the
            ' others. They have zero ids, and both save routines skip them.
            Return New OfferRowVm With {
                .Kind       = OfferRowKind.ColumnHeader,
                .Posizione  = MiniCAD.Localization.Loc.T("OfferteManagerForm_Col_Posizione"),
                .Modello    = MiniCAD.Localization.Loc.T("OfferteManagerForm_Col_Modello"),
                .Descrizione = MiniCAD.Localization.Loc.T("OfferteManagerForm_Col_Descrizione")
            }
        End Function

        ''' <summary>
        ''' Walks upward from fromIndex, that row included, to the nearest chapter row. For rows 0
        ''' Chapter A, 1 Header, 2 Article, 3 Chapter B, 4 Header, 5 Article: index 5 gives 3, index
        ''' 2 gives 0, and index 3 gives 3. A negative fromIndex, or no chapter above, gives -1.
        ''' </summary>
        Private Shared Function FindOwningChapterIndex(state As OfferTabState, fromIndex As Integer) As Integer
            For i = fromIndex To 0 Step -1
                If state.Rows(i).Kind = OfferRowKind.Chapter Then Return i
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Returns the index just past the chapter's section: the next chapter row or Count. With
        ''' the rows above, chapter 0 gives 3 and chapter 3 gives 6. Inserting at that index appends
        ''' after the chapter's last article.
        ''' </summary>
        Private Shared Function FindChapterSectionEnd(state As OfferTabState, chapterRowIndex As Integer) As Integer
            Dim i = chapterRowIndex + 1
            While i < state.Rows.Count AndAlso state.Rows(i).Kind <> OfferRowKind.Chapter
                i += 1
            End While
            Return i
        End Function

        ' ── Menu contestuale sulla griglia ──────────────────────────────────
        Private Sub OnGridMouseUp(state As OfferTabState, e As MouseEventArgs)
            If e.Button <> MouseButtons.Right Then Exit Sub

            Dim view = state.View
            ' A right click on a row also focuses it. clickedIdx is that row's position in
            ' state.Rows, and it stays -1 for a click below the last row.
            Dim hit = view.CalcHitInfo(e.Location)
            Dim clickedIdx As Integer = -1
            If hit.InRow Then
                view.FocusedRowHandle = hit.RowHandle
                Dim rowVm = TryCast(view.GetRow(hit.RowHandle), OfferRowVm)
                If rowVm IsNot Nothing Then clickedIdx = state.Rows.IndexOf(rowVm)
            End If

            ' Stato della riga clickata: guida l'abilitazione degli item del menu.
            '   Nothing = click su area vuota sotto l'ultima riga
            Dim kind As OfferRowKind? = If(clickedIdx >= 0, state.Rows(clickedIdx).Kind, CType(Nothing, OfferRowKind?))

            Dim menu As New ContextMenuStrip
            menu.BackColor = Color.FromArgb(40, 40, 58) : menu.ForeColor = Color.White

            Dim itmAddMainchapter As New ToolStripMenuItem(MiniCAD.Localization.Loc.T("OfferteManagerForm_Menu_AddChapter")) With {.ForeColor = Color.White}
            ' A new chapter always goes to the end of the list, whatever row was clicked.
            AddHandler itmAddMainchapter.Click, Sub(s, ev) AddChapterRow(state)
            menu.Items.Add(itmAddMainchapter)

            Dim itmAddVoice As New ToolStripMenuItem(MiniCAD.Localization.Loc.T("OfferteManagerForm_Menu_AddArticle")) With {.ForeColor = Color.White}
            ' The clicked index decides which chapter receives the new article; see AddArticleRow.
            AddHandler itmAddVoice.Click, Sub(s, ev) AddArticleRow(state, clickedIdx)
            menu.Items.Add(itmAddVoice)

            menu.Items.Add(New ToolStripSeparator)

            ' Cancella articolo: abilitato solo se cliccata una riga Article
            Dim itmDelArt As New ToolStripMenuItem(MiniCAD.Localization.Loc.T("OfferteManagerForm_Menu_DeleteArticle")) With {.ForeColor = Color.White,
                .Enabled = kind.HasValue AndAlso kind.Value = OfferRowKind.Article}
            AddHandler itmDelArt.Click, Sub(s, ev) DeleteArticleAt(state, clickedIdx)
            menu.Items.Add(itmDelArt)

            ' Cancella capitolo: abilitato solo se cliccata una riga Chapter
            Dim itmDelCap As New ToolStripMenuItem(MiniCAD.Localization.Loc.T("OfferteManagerForm_Menu_DeleteChapter")) With {.ForeColor = Color.White,
                .Enabled = kind.HasValue AndAlso kind.Value = OfferRowKind.Chapter}
            AddHandler itmDelCap.Click, Sub(s, ev) DeleteChapterAt(state, clickedIdx)
            menu.Items.Add(itmDelCap)

            menu.Items.Add(New ToolStripSeparator)

            Dim itmCopy As New ToolStripMenuItem(MiniCAD.Localization.Loc.T("OfferteManagerForm_Menu_Copy")) With {.ForeColor = Color.White}
            AddHandler itmCopy.Click, Sub(s, ev) CopySelectedRows(state)
            menu.Items.Add(itmCopy)

            Dim itmPaste As New ToolStripMenuItem(MiniCAD.Localization.Loc.T("OfferteManagerForm_Menu_Paste")) With {
                .ForeColor = Color.White,
                .Enabled   = _rowClipboard.Count > 0
            }
            AddHandler itmPaste.Click, Sub(s, ev) PasteRows(state, clickedIdx)
            menu.Items.Add(itmPaste)

            menu.Show(state.Grid, e.Location)
        End Sub

        ' ══════════════════════════════════════════════════════════════
        '  Drag and drop delle righe articolo
        ' ══════════════════════════════════════════════════════════════

        ' ── Registra il candidato drag al mouse-down sinistro ────────────────
        Private Sub OnGridMouseDown(state As OfferTabState, e As MouseEventArgs)
            ' Clearing first means a press of the other button, or a press outside an article,
            ' cancels any candidate left from an earlier press.
            _dragCandidateRow   = Nothing
            _dragCandidateState = Nothing
            If e.Button <> MouseButtons.Left Then Exit Sub
            Dim hit = state.View.CalcHitInfo(e.Location)
            If hit.InRow Then
                Dim vm = TryCast(state.View.GetRow(hit.RowHandle), OfferRowVm)
                ' Only article rows can be dragged; chapters and column headers stay in place.
                If vm IsNot Nothing AndAlso vm.Kind = OfferRowKind.Article Then
                    _dragCandidateRow   = vm
                    _dragCandidateState = state
                    _dragStartPoint     = e.Location
                End If
            End If
        End Sub

        ' ── Inizia DoDragDrop quando si supera la soglia di movimento ────────
        Private Sub OnGridMouseMove(state As OfferTabState, e As MouseEventArgs)
            If _dragCandidateRow Is Nothing OrElse e.Button <> MouseButtons.Left Then Exit Sub
            Dim dragSize = SystemInformation.DragSize
            ' For a 4 × 4 drag size and a start point of (100, 50), the zone is X 98, Y 48, 4 wide
            ' and 4 high. Moves to x 98–101 and y 48–51 are ignored, and (102, 50) starts the
            ' drag.
            Dim dragZone As New Rectangle(
                _dragStartPoint.X - dragSize.Width  \ 2,
                _dragStartPoint.Y - dragSize.Height \ 2,
                dragSize.Width, dragSize.Height)
            If dragZone.Contains(e.Location) Then Exit Sub
            ' Il mouse si è mosso oltre la soglia: avvia drag
            Dim payload As New RowDragPayload With {
                .SourceState = _dragCandidateState,
                .Row         = _dragCandidateRow
            }
            ' DoDragDrop returns only when the drag ends. Clearing the candidate first stops later
            ' moves with the button still down from starting a second drag.
            _dragCandidateRow   = Nothing
            _dragCandidateState = Nothing
            ' Nothing happens after DoDragDrop returns; the row is moved entirely in
            ' OnGridDragDrop.
            state.Grid.DoDragDrop(payload, DragDropEffects.Move)
        End Sub

        ' ── Accetta solo payload di tipo RowDragPayload ──────────────────────
        Private Sub OnGridDragEnter(sender As Object, e As DragEventArgs)
            ' Only the internal payload is accepted. Files, text and other data get the no-drop
            ' cursor.
            e.Effect = If(e.Data.GetDataPresent(GetType(RowDragPayload)),
                          DragDropEffects.Move, DragDropEffects.None)
        End Sub

        ' ── Gestisce il drop: sposta la riga nel capitolo di destinazione ────
        Private Sub OnGridDragDrop(targetState As OfferTabState, e As DragEventArgs)
            If Not e.Data.GetDataPresent(GetType(RowDragPayload)) Then Exit Sub
            Dim payload = DirectCast(e.Data.GetData(GetType(RowDragPayload)), RowDragPayload)
            Dim rowVm      = payload.Row
            Dim sourceSt   = payload.SourceState

            ' Identifica la riga di destinazione al punto di drop
            Dim clientPt   = targetState.Grid.PointToClient(New Point(e.X, e.Y))
            Dim hit        = targetState.View.CalcHitInfo(clientPt)
            ' A drop below the last row, or anywhere outside a row, is ignored.
            If Not hit.InRow Then Exit Sub

            Dim targetRowVm = TryCast(targetState.View.GetRow(hit.RowHandle), OfferRowVm)
            If targetRowVm Is Nothing OrElse targetRowVm Is rowVm Then Exit Sub

            ' Trova il capitolo che possiede la riga di destinazione
            Dim targetIdx      = targetState.Rows.IndexOf(targetRowVm)
            Dim chapterIdx     = FindOwningChapterIndex(targetState, targetIdx)
            ' A drop on a row with no chapter above it is ignored.
            If chapterIdx < 0 Then Exit Sub

            Dim targetChapter As OfferRowVm = targetState.Rows(chapterIdx)

            ' Scarta drop dentro lo stesso capitolo
            Dim sourceChapterIdx = FindOwningChapterIndex(sourceSt, sourceSt.Rows.IndexOf(rowVm))
            ' A drop inside the row's own chapter is ignored, so a drop cannot reorder articles
            ' within one chapter.
            If sourceSt Is targetState AndAlso sourceChapterIdx >= 0 AndAlso
               sourceSt.Rows(sourceChapterIdx) Is targetChapter Then Exit Sub

            ' Sposta la riga
            sourceSt.Rows.Remove(rowVm)
            ' The chapter index is read again after the removal. If the row sat above the target
            ' chapter in the same list, the chapter has shifted down one; for example, an article
            ' at 2 with the target chapter at 3 leaves the chapter at 2.
            Dim newChapterIdx = targetState.Rows.IndexOf(targetChapter)
            Dim insertPos     = FindChapterSectionEnd(targetState, newChapterIdx)
            ' The row object keeps its ids. If it is already stored, SaveTabToDb updates it with
            ' the new chapter id and number instead of inserting it.
            targetState.Rows.Insert(insertPos, rowVm)

            ' Both tabs are marked dirty when the row crosses tabs, since each list has changed.
            MarkDirty(sourceSt)
            If sourceSt IsNot targetState Then MarkDirty(targetState)
        End Sub

        ' ── Copia le righe selezionate negli appunti interni ─────────────────
        Private Sub CopySelectedRows(state As OfferTabState)
            Dim selected As New List(Of OfferRowVm)

            ' Righe selezionate
            For Each rh In state.View.GetSelectedRows()
                Dim vm = TryCast(state.View.GetRow(rh), OfferRowVm)
                If vm IsNot Nothing AndAlso vm.Kind <> OfferRowKind.ColumnHeader Then
                    selected.Add(vm)
                End If
            Next

            ' In assenza di selezione multipla, usa la riga attualmente messa a fuoco
            If selected.Count = 0 Then
                Dim vm = TryCast(state.View.GetFocusedRow(), OfferRowVm)
                If vm IsNot Nothing AndAlso vm.Kind <> OfferRowKind.ColumnHeader Then
                    selected.Add(vm)
                End If
            End If

            If selected.Count = 0 Then
                MessageBox.Show(MiniCAD.Localization.Loc.T("OfferteManagerForm_Msg_NoRowsSelected"), MiniCAD.Localization.Loc.T("OfferteManagerForm_Title"),
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            ' Mantieni l'ordine originale della griglia
            selected.Sort(Function(a, b) state.Rows.IndexOf(a).CompareTo(state.Rows.IndexOf(b)))

            ' The clipboard is replaced, not extended, on every copy. It belongs to the form, so
            ' it can be pasted in any tab.
            _rowClipboard.Clear()
            For Each vm In selected
                _rowClipboard.Add(New ClipboardRow With {
                    .Kind          = vm.Kind,
                    .Posizione     = vm.Posizione,
                    .Modello       = vm.Modello,
                    .Descrizione   = vm.Descrizione,
                    .PrezzoUnitario = vm.PrezzoUnitario,
                    .Quantita      = vm.Quantita
                })
            Next
        End Sub

        ' ── Incolla le righe dal clipboard nella tab corrente ─────────────────
        '     clickedRowIndex: indice nella grid della riga cliccata (-1 se area vuota)
        Private Sub PasteRows(state As OfferTabState, clickedRowIndex As Integer)
            If _rowClipboard.Count = 0 Then Exit Sub

            ' Capitolo di partenza: quello della riga cliccata, altrimenti l'ultimo
            Dim activeChapterIdx As Integer = -1
            If clickedRowIndex >= 0 Then
                ' Pasted articles go to the clicked row's chapter, or to the last chapter when the
                ' click was on empty space or above any chapter.
                activeChapterIdx = FindOwningChapterIndex(state, clickedRowIndex)
            End If
            If activeChapterIdx < 0 Then
                For i = state.Rows.Count - 1 To 0 Step -1
                    If state.Rows(i).Kind = OfferRowKind.Chapter Then
                        activeChapterIdx = i : Exit For
                    End If
                Next
            End If

            Dim pasted = False

            For Each cr In _rowClipboard
                ' A copied chapter is pasted at the end of the list with a new header row, and it
                ' becomes the target for the copied articles that follow it. Only its name is
                ' copied; its original articles come along only if they were copied too.
                If cr.Kind = OfferRowKind.Chapter Then
                    ' Incolla come nuovo capitolo con la sua intestazione
                    state.Rows.Add(New OfferRowVm With {
                        .Kind      = OfferRowKind.Chapter,
                        .Posizione = cr.Posizione
                    })
                    state.Rows.Add(MakeHeaderRow())
                    ' Count - 2 is the new chapter row, because its header row was added right
                    ' after it.
                    activeChapterIdx = state.Rows.Count - 2
                    pasted = True
                Else
                    ' Incolla come articolo nel capitolo attivo
                    If activeChapterIdx >= 0 Then
                        Dim newVm As New OfferRowVm With {
                            .Kind           = OfferRowKind.Article,
                            .Posizione      = cr.Posizione,
                            .Modello        = cr.Modello,
                            .Descrizione    = cr.Descrizione,
                            .PrezzoUnitario = cr.PrezzoUnitario,
                            .Quantita       = cr.Quantita
                        }
                        ' The section end is computed again for each article, so several pasted
                        ' articles stay in clipboard order after the chapter's existing rows.
                        state.Rows.Insert(FindChapterSectionEnd(state, activeChapterIdx), newVm)
                        pasted = True
                    End If
                End If
            Next

            If Not pasted Then
                MessageBox.Show(MiniCAD.Localization.Loc.T("OfferteManagerForm_Msg_NeedChapterFirst"),
                                MiniCAD.Localization.Loc.T("OfferteManagerForm_Title"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            MarkDirty(state)
        End Sub

        ''' <summary>
        ''' InputBox returns an empty string on Cancel, so Cancel and a blank name both add nothing.
        ''' </summary>
        Private Sub AddChapterRow(state As OfferTabState)
            Dim name = InputBox(
                MiniCAD.Localization.Loc.T("OfferteManagerForm_Input_NewChapterName"),
                MiniCAD.Localization.Loc.T("OfferteManagerForm_Input_NewChapterTitle"),
                "")
            If String.IsNullOrWhiteSpace(name) Then Exit Sub

            ' Aggiunge la riga capitolo + la riga intestazione colonne
            state.Rows.Add(New OfferRowVm With {
                .Kind      = OfferRowKind.Chapter,
                .Posizione = name.Trim()
            })
            ' The new chapter is appended at the end with a zero ChapterIdx, so the next save
            ' inserts it.
            state.Rows.Add(MakeHeaderRow())

            MarkDirty(state)
        End Sub

        ''' <summary>
        ''' Apre il dialog di selezione dal catalogo e aggiunge l'articolo scelto al
        ''' capitolo corrente/selezionato. Prezzo = L01PrezzoUnit; la Quantita predefinita
        ''' è 1, modificabile direttamente a grid.
        ''' </summary>
        ''' <param name="clickedRowIndex">Indice nella grid della riga cliccata col tasto destro
        '''   (-1 se area vuota). Determina quale capitolo riceve il nuovo articolo.</param>
        Private Sub AddArticleRow(state As OfferTabState, clickedRowIndex As Integer)
            If Not CheckPrerequisites() Then Exit Sub

            ' Without a chapter there is nowhere to place an article, so the check runs before the
            ' catalog dialog opens.
            If Not state.Rows.Any(Function(r) r.Kind = OfferRowKind.Chapter) Then
                MessageBox.Show(
                    MiniCAD.Localization.Loc.T("OfferteManagerForm_Msg_NeedChapterFirst"),
                    MiniCAD.Localization.Loc.T("OfferteManagerForm_Title"),
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information)
                Exit Sub
            End If

            ' Capitolo di atterraggio: se è stata cliccata una riga ne usiamo il capitolo
            ' proprietario; altrimenti (right-click su area vuota) usiamo l'ultimo capitolo.
            Dim targetIdx As Integer = If(clickedRowIndex >= 0,
                                          FindOwningChapterIndex(state, clickedRowIndex),
                                          -1)
            ' After the check above, the last chapter is always available as a fallback.
            If targetIdx < 0 Then
                For i = state.Rows.Count - 1 To 0 Step -1
                    If state.Rows(i).Kind = OfferRowKind.Chapter Then
                        targetIdx = i : Exit For
                    End If
                Next
            End If
            If targetIdx < 0 Then Exit Sub

            Dim selectedModello As String
            Using dlg As New AsOfferteSelectorForm()
                ' Closing the selector without OK adds nothing.
                If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
                selectedModello = dlg.SelectedModello
            End Using

            If String.IsNullOrWhiteSpace(selectedModello) Then Exit Sub

            Try
                Cursor.Current = Cursors.WaitCursor

                Dim art As OfferteRepository.OfferPrintArticle
                If AppSettings.AsOfferteUsesApi Then
                    Dim lic = LicenseGate.CurrentLicense
                    art = AcadSelectorApiClient.GetCatalogArticleForPrint(
                        AppSettings.AsOfferteApiBaseUrl, lic.ApiKey,
                        lic.TableName, lic.CodiceCliente, selectedModello)
                Else
                    Using dbConn As New SqlConnection(AppSettings.AsOfferteConnectionString)
                        dbConn.Open()
                        art = OfferteRepository.GetCatalogArticleForPrint(dbConn, selectedModello)
                    End Using
                End If

                If art Is Nothing Then
                    MessageBox.Show(
                        MiniCAD.Localization.Loc.T("OfferteManagerForm_Msg_ArticleNotInCatalog", selectedModello),
                        MiniCAD.Localization.Loc.T("OfferteManagerForm_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If

                ' The new row has no position and a zero ArticoloIdx. It must be saved before a
                ' double click can open the editor on it.
                Dim newRow As New OfferRowVm With {
                    .Kind           = OfferRowKind.Article,
                    .Modello        = art.Modello,
                    .Descrizione    = art.DescBreve,
                    .PrezzoUnitario = art.L01PrezzoUnit,
                    .Quantita       = 1.0
                }
                ' Inserted at the end of the target chapter's section, after its existing
                ' articles.
                state.Rows.Insert(FindChapterSectionEnd(state, targetIdx), newRow)
                MarkDirty(state)

            Catch ex As Exception
                MessageBox.Show(MiniCAD.Localization.Loc.T("OfferteManagerForm_Msg_LoadError", ex.Message),
                                MiniCAD.Localization.Loc.T("OfferteManagerForm_Title"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                Cursor.Current = Cursors.Default
            End Try
        End Sub

        ' ── Cancella una singola riga Article (per indice grid) ─────────────
        Private Sub DeleteArticleAt(state As OfferTabState, rowIndex As Integer)
            ' Bounds and kind are checked again, so a stale index from the menu cannot remove the
            ' wrong row.
            If rowIndex < 0 OrElse rowIndex >= state.Rows.Count Then Exit Sub
            If state.Rows(rowIndex).Kind <> OfferRowKind.Article Then Exit Sub

            Dim vm = state.Rows(rowIndex)
            state.Rows.RemoveAt(rowIndex)
            ' Only stored articles are queued; a row that was never saved simply disappears.
            If vm.ArticoloIdx > 0 Then state.PendingDeletes.Add(vm)
            MarkDirty(state)
        End Sub

        ' ── Cancella un intero capitolo + le sue righe articolo (per indice grid) ──
        Private Sub DeleteChapterAt(state As OfferTabState, rowIndex As Integer)
            If rowIndex < 0 OrElse rowIndex >= state.Rows.Count Then Exit Sub
            If state.Rows(rowIndex).Kind <> OfferRowKind.Chapter Then Exit Sub

            Dim vm  = state.Rows(rowIndex)
            Dim msg = MiniCAD.Localization.Loc.T("OfferteManagerForm_Msg_ConfirmDeleteChapter", vm.Posizione)
            If MessageBox.Show(msg, MiniCAD.Localization.Loc.T("OfferteManagerForm_Title"),
                               MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Exit Sub

            ' Rimuove il capitolo E tutte le righe articolo/header successive
            Dim sectionEnd = FindChapterSectionEnd(state, rowIndex)
            ' Removal runs backward so the indices still to be removed stay valid. A chapter at 3
            ' with section end 7 removes 6, 5, 4 and then 3.
            For i = sectionEnd - 1 To rowIndex Step -1
                state.Rows.RemoveAt(i)
            Next
            ' Only the chapter row is queued; its stored articles are not queued one by one.
            If vm.ChapterIdx > 0 Then
                state.PendingDeletes.Add(vm)   ' la VM Chapter
            End If
            MarkDirty(state)
        End Sub

        ' ══════════════════════════════════════════════════════════════
        '  Chiusura tab
        ' ══════════════════════════════════════════════════════════════
        Private Sub CloseTab(page As TabPage)
            Dim state = _tabStates.Find(Function(t) t.Page Is page)
            If state Is Nothing Then Exit Sub

            If state.Dirty Then
                Dim res = MessageBox.Show(
                    MiniCAD.Localization.Loc.T("OfferteManagerForm_Msg_UnsavedChanges", state.OfferName),
                    MiniCAD.Localization.Loc.T("OfferteManagerForm_Title"),
                    MessageBoxButtons.YesNoCancel,
                    MessageBoxIcon.Warning)
                If res = DialogResult.Cancel Then Exit Sub
                ' Both statements after Then belong to the single-line If. SaveState reports its
                ' own errors and leaves Dirty set when it fails, so the tab stays open then.
                If res = DialogResult.Yes Then SaveState(state) : If state.Dirty Then Exit Sub
            End If

            ' Dropping the state lets the same offer be opened again later with freshly loaded
            ' rows.
            _tabStates.Remove(state)
            _tabs.TabPages.Remove(state.Page)
        End Sub

        ' ══════════════════════════════════════════════════════════════
        '  Chiusura finestra
        ' ══════════════════════════════════════════════════════════════
        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            ' Yes closes and discards all unsaved tabs; No cancels the close. Nothing is saved
            ' here.
            If _tabStates.Any(Function(t) t.Dirty) Then
                If MessageBox.Show(
                        MiniCAD.Localization.Loc.T("OfferteManagerForm_Msg_UnsavedChangesOnClose"),
                        MiniCAD.Localization.Loc.T("OfferteManagerForm_Title"),
                        MessageBoxButtons.YesNo,
                        MessageBoxIcon.Warning) <> DialogResult.Yes Then
                    e.Cancel = True
                    Exit Sub
                End If
            End If
            MyBase.OnFormClosing(e)
        End Sub

        ' ══════════════════════════════════════════════════════════════
        '  Caricamento offerta da DB in una tab
        ' ══════════════════════════════════════════════════════════════
        Private Sub LoadOfferIntoTab(offerIdx As Integer, offerName As String)
            Dim existing = _tabStates.Find(Function(t) t.OfferIdx = offerIdx)
            ' An offer already open is only selected. Reloading would append its rows a second
            ' time, because GetOrCreateTab returns the existing state.
            If existing IsNot Nothing Then
                _tabs.SelectedTab = existing.Page
                Exit Sub
            End If

            Try
                Cursor.Current = Cursors.WaitCursor

                ' Carica capitoli e articoli
                Dim chapters As List(Of OfferteRepository.OfferChapterEditRow)
                Dim articles As List(Of OfferteRepository.OfferArticleEditRow)

                If AppSettings.AsOfferteUsesApi Then
                    Dim lic = LicenseGate.CurrentLicense
                    Dim resp = AcadSelectorApiClient.GetOfferForEdit(
                        AppSettings.AsOfferteApiBaseUrl, lic.ApiKey,
                        lic.TableName, lic.CodiceCliente, offerIdx)
                    chapters = resp.Chapters
                    articles = resp.Articles
                Else
                    Using dbConn As New SqlConnection(AppSettings.AsOfferteConnectionString)
                        dbConn.Open()
                        chapters = OfferteRepository.GetChaptersForOffer(dbConn, offerIdx)
                        articles = OfferteRepository.GetArticlesForOfferEdit(dbConn, offerIdx)
                    End Using
                End If

                ' The tab is created only after both lists are fetched, so a failed fetch leaves
                ' no empty tab.
                Dim state = GetOrCreateTab(offerIdx, offerName)

                ' Raggruppa articoli per capitolo
                Dim artByChapter As New Dictionary(Of Integer, List(Of OfferteRepository.OfferArticleEditRow))
                For Each a In articles
                    If Not artByChapter.ContainsKey(a.ChapterIdx) Then
                        artByChapter(a.ChapterIdx) = New List(Of OfferteRepository.OfferArticleEditRow)
                    End If
                    artByChapter(a.ChapterIdx).Add(a)
                Next

                ' Each chapter gets a chapter row, a header row and then its articles. This is the
                ' same pattern AddChapterRow and PasteRows produce, and the one
                ' FindChapterSectionEnd relies on.
                For Each ch In chapters
                    ' Riga capitolo
                    state.Rows.Add(New OfferRowVm With {
                        .Kind      = OfferRowKind.Chapter,
                        .ChapterIdx = ch.ChapterIdx,
                        .Posizione  = ch.Nome
                    })
                    ' Riga intestazione colonne
                    state.Rows.Add(MakeHeaderRow())

                    ' Righe articolo
                    If artByChapter.ContainsKey(ch.ChapterIdx) Then
                        For Each art In artByChapter(ch.ChapterIdx)
                            state.Rows.Add(New OfferRowVm With {
                                .Kind           = OfferRowKind.Article,
                                .ChapterIdx     = ch.ChapterIdx,
                                .ArticoloIdx    = art.ArticoloIdx,
                                .Posizione      = art.Posizione,
                                .Modello        = art.Modello,
                                .Descrizione    = art.Descrizione,
                                .PrezzoUnitario = art.PrezzoUnitario,
                                .Quantita       = art.Quantita
                            })
                        Next
                    End If
                Next

                ' Filling the rows is not a user edit, so the tab opens clean.
                state.Dirty = False
                _tabs.SelectedTab = state.Page
                _tabs.Invalidate()

            Catch ex As Exception
                MessageBox.Show(MiniCAD.Localization.Loc.T("OfferteManagerForm_Msg_LoadError", ex.Message), MiniCAD.Localization.Loc.T("OfferteManagerForm_Title"),
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                Cursor.Current = Cursors.Default
            End Try
        End Sub

        ' ══════════════════════════════════════════════════════════════
        '  Salvataggio
        ' ══════════════════════════════════════════════════════════════

        ''' <summary>
        ''' Salva le righe di uno stato sull'offerta target.
        ''' - <paramref name="forceInsertAll"/> = True forza l'insert di capitoli/articoli anche se
        '''   i loro Idx sono > 0 (usato dal Salva Con Nome, dove tutto va ricreato sulla copia).
        ''' - <paramref name="applyDeletes"/> = True processa state.PendingDeletes (False per
        '''   Salva Con Nome).
        ''' In entrambi i casi Numord è ricalcolato linearmente per garantire l'ordinamento
        ''' (capitolo / articoli / capitolo / ...).
        ''' </summary>
        Private Sub SaveTabToDb(conn As SqlConnection, tx As SqlTransaction,
                                targetOfferIdx As Integer, state As OfferTabState,
                                forceInsertAll As Boolean, applyDeletes As Boolean)

            ' 0. Cancellazioni pendenti (solo in Salva, non in Salva Con Nome)
            If applyDeletes Then
                ' Deletes run first, on the same transaction, so a rollback undoes them too. The
                ' queue is not cleared here; SaveState clears it after the commit.
                For Each delVm In state.PendingDeletes
                    If delVm.Kind = OfferRowKind.Article AndAlso delVm.ArticoloIdx > 0 Then
                        OfferteRepository.DeleteArticolo(conn, tx, delVm.ArticoloIdx)
                    ElseIf delVm.Kind = OfferRowKind.Chapter AndAlso delVm.ChapterIdx > 0 Then
                        OfferteRepository.DeleteChapter(conn, tx, delVm.ChapterIdx)
                    End If
                Next
            End If

            ' 1. Itera le righe e applica i dati.
            ' Numord progressivo lineare per preservare l'ordinamento nel DB.
            Dim contAll = 0        ' contatore unificato (capitoli + articoli)
            ' Holds the id of the most recent chapter row, which every following article is saved
            ' under. This is how list position decides ownership.
            Dim chapterDbIdx = 0   ' Idx del capitolo corrente

            ' Example: rows Chapter A, Header, Art1, Art2, Chapter B, Header, Art3 get numbers 0,
            ' 1, 2, 3, 4 for A, Art1, Art2, B and Art3. Header rows take no number.
            For Each vm In state.Rows

                ' Le righe intestazione non vengono salvate.
                If vm.Kind = OfferRowKind.ColumnHeader Then Continue For

                If vm.Kind = OfferRowKind.Chapter Then
                    ' With forceInsertAll, used by Save As, even stored chapters are inserted
                    ' under the target offer. The new id is written back so that later saves
                    ' update instead of inserting.
                    If forceInsertAll OrElse vm.ChapterIdx <= 0 Then
                        vm.ChapterIdx = OfferteRepository.InsertChapter(
                            conn, tx, targetOfferIdx, vm.Posizione, contAll)
                    Else
                        OfferteRepository.UpdateChapterRow(conn, tx, vm.ChapterIdx, vm.Posizione, contAll)
                    End If
                    ' A chapter inserted in this pass hands its new id straight to the articles
                    ' after it, so a new chapter and its new articles are saved in one run.
                    chapterDbIdx = vm.ChapterIdx
                Else
                    If forceInsertAll OrElse vm.ArticoloIdx <= 0 Then
                        ' Nuovo articolo (o forzato): prima lo registra con InsertArticolo
                        ' e poi allinea modello/descrizione/quantità/prezzo via UpdateArticleFields.
                        ' TxtMnc = Modello (Codice R12).
                        Dim newArtIdx = 0
                        ' The insert receives a whole quantity of at least 1; Math.Round turns 2.5
                        ' into 2, and 0.3 becomes 0 and then 1. UpdateArticleFields then writes
                        ' the exact Double quantity and the price. Whatever is left in newArtIdx
                        ' after the call becomes the row's id.
                        OfferteRepository.InsertArticolo(conn, tx, chapterDbIdx, contAll,
                                                         vm.Posizione, vm.Modello, vm.Modello,
                                                         CInt(Math.Max(1, Math.Round(vm.Quantita))),
                                                         newArtIdx)
                        OfferteRepository.UpdateArticleFields(conn, tx, newArtIdx,
                                                              vm.Posizione, vm.Modello, vm.Descrizione,
                                                              vm.PrezzoUnitario, vm.Quantita)
                        vm.ArticoloIdx = newArtIdx
                    Else
                        ' Updates always rewrite the chapter id and number as well. That is how
                        ' drags between chapters and changes in order reach the database.
                        OfferteRepository.UpdateArticleRow(conn, tx, vm.ArticoloIdx, chapterDbIdx, contAll,
                                                           vm.Posizione, vm.Modello, vm.Descrizione,
                                                           vm.PrezzoUnitario, vm.Quantita)
                    End If
                End If

                ' Advanced only after a chapter or article, keeping the numbering contiguous.
                contAll += 1
            Next
        End Sub

        ''' <summary>
        ''' Salva le righe di uno stato sull'offerta target tramite API HTTP.
        ''' </summary>
        Private Sub SaveTabViaApi(targetOfferIdx As Integer, state As OfferTabState,
                                  forceInsertAll As Boolean, applyDeletes As Boolean)
            Dim lic = LicenseGate.CurrentLicense

            ' Deletes are built only when applyDeletes is set; Save As passes False.
            Dim deletes As New List(Of SaveOfferEditDelete)
            If applyDeletes Then
                For Each delVm In state.PendingDeletes
                    If delVm.Kind = OfferRowKind.Article AndAlso delVm.ArticoloIdx > 0 Then
                        deletes.Add(New SaveOfferEditDelete With {.Kind = "Article", .Idx = delVm.ArticoloIdx})
                    ElseIf delVm.Kind = OfferRowKind.Chapter AndAlso delVm.ChapterIdx > 0 Then
                        deletes.Add(New SaveOfferEditDelete With {.Kind = "Chapter", .Idx = delVm.ChapterIdx})
                    End If
                Next
            End If

            ' Mappatura OfferRow → SaveOfferEditRow. Le righe Header non vengono inviate.
            ' Numord non viene inviato.
            Dim rowsToSend As New List(Of OfferRowVm)
            ' rowsToSend stays parallel to wireRows, so the results can be matched back to view
            ' models by position.
            Dim wireRows As New List(Of SaveOfferEditRow)
            For Each vm In state.Rows
                If vm.Kind = OfferRowKind.ColumnHeader Then Continue For
                rowsToSend.Add(vm)
                wireRows.Add(New SaveOfferEditRow With {
                    .Kind           = If(vm.Kind = OfferRowKind.Chapter, "Chapter", "Article"),
                    .ChapterIdx     = vm.ChapterIdx,
                    .ArticoloIdx    = vm.ArticoloIdx,
                    .Posizione      = vm.Posizione,
                    .Modello        = vm.Modello,
                    .Descrizione    = vm.Descrizione,
                    .PrezzoUnitario = vm.PrezzoUnitario,
                    .Quantita       = vm.Quantita
                })
            Next

            ' The whole save is a single call, with no local transaction; if it throws, no ids are
            ' written back and PendingDeletes is kept.
            Dim results = AcadSelectorApiClient.SaveOfferEdit(
                AppSettings.AsOfferteApiBaseUrl, lic.ApiKey, lic.TableName, lic.CodiceCliente,
                targetOfferIdx, forceInsertAll, applyDeletes, deletes, wireRows)

            ' Sincronizza gli Idx restituiti dal server.
            For i = 0 To rowsToSend.Count - 1
                ' Results are read by position, which depends on one entry per sent row in the
                ' same order. Chapters take their ChapterIdx and articles their ArticoloIdx.
                With rowsToSend(i)
                    If .Kind = OfferRowKind.Chapter Then
                        .ChapterIdx = results(i).ChapterIdx
                    Else
                        .ArticoloIdx = results(i).ArticoloIdx
                    End If
                End With
            Next

            ' Reached only when the call returned, so deletes from a failed call are sent again on
            ' the next save.
            If applyDeletes Then state.PendingDeletes.Clear()
        End Sub

        ' SaveTabToDb writes the ids of inserted rows into the rows; a rollback undoes those
        ' inserts, so the rows get back the ids they had before the save.
        Private Shared Function SaveIds(state As OfferTabState) As List(Of Integer())
            ' The snapshot is positional. It stays valid because the save runs synchronously on
            ' the UI thread, so the rows cannot be added, removed or reordered before RestoreIds.
            Return state.Rows.Select(Function(r) New Integer() {r.ChapterIdx, r.ArticoloIdx}).ToList()
        End Function

        Private Shared Sub RestoreIds(state As OfferTabState, ids As List(Of Integer()))
            ' Each pair holds ChapterIdx at position 0 and ArticoloIdx at position 1.
            For i = 0 To ids.Count - 1
                state.Rows(i).ChapterIdx = ids(i)(0)
                state.Rows(i).ArticoloIdx = ids(i)(1)
            Next
        End Sub

        ''' <summary>
        ''' Shared by the Save button and CloseTab. Errors are shown here and not rethrown, so
        ''' callers read Dirty to learn whether the save worked.
        ''' </summary>
        Private Sub SaveState(state As OfferTabState)
            Try
                Cursor.Current = Cursors.WaitCursor

                If AppSettings.AsOfferteUsesApi Then
                    SaveTabViaApi(state.OfferIdx, state, forceInsertAll:=False, applyDeletes:=True)
                Else
                    Using dbConn As New SqlConnection(AppSettings.AsOfferteConnectionString)
                        dbConn.Open()
                        ' One transaction covers the queued deletes and every row write, so a
                        ' failure leaves the database as it was.
                        Using tx = dbConn.BeginTransaction()
                            ' Taken before SaveTabToDb writes new ids into rows inserted during
                            ' this save.
                            Dim ids = SaveIds(state)
                            Try
                                SaveTabToDb(dbConn, tx, state.OfferIdx, state,
                                            forceInsertAll:=False, applyDeletes:=True)
                                tx.Commit()
                                ' Cleared only once committed, so deletes rolled back are sent again.
                                state.PendingDeletes.Clear()
                            Catch
                                tx.Rollback()
                                RestoreIds(state, ids)
                                ' Rethrown to the outer Catch, which shows the error and skips
                                ' clearing Dirty.
                                Throw
                            End Try
                        End Using
                    End Using
                End If

                ' Cleared only after a save that succeeded on either path.
                state.Dirty = False
                _tabs.Invalidate()
                MessageBox.Show(MiniCAD.Localization.Loc.T("OfferteManagerForm_Msg_Saved"),
                                MiniCAD.Localization.Loc.T("OfferteManagerForm_Title"), MessageBoxButtons.OK, MessageBoxIcon.Information)

            Catch ex As Exception
                MessageBox.Show(MiniCAD.Localization.Loc.T("OfferteManagerForm_Msg_SaveError", ex.Message),
                                MiniCAD.Localization.Loc.T("OfferteManagerForm_Title"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                Cursor.Current = Cursors.Default
            End Try
        End Sub

        ' ══════════════════════════════════════════════════════════════
        '  Prerequisiti
        ' ══════════════════════════════════════════════════════════════
        Private Function CheckPrerequisites() As Boolean
            ' Every database-backed action stops here unless offer mode is on.
            If Not AppSettings.UseAsOfferte Then
                MessageBox.Show(
                    MiniCAD.Localization.Loc.T("OfferteManagerForm_Msg_OnlyAsOfferteMode"),
                    MiniCAD.Localization.Loc.T("OfferteManagerForm_Title"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If
            ' Each mode needs its own setting: a base URL for the API, a connection string for SQL
            ' Server.
            If AppSettings.AsOfferteUsesApi Then
                If String.IsNullOrWhiteSpace(AppSettings.AsOfferteApiBaseUrl) Then
                    MessageBox.Show(
                        MiniCAD.Localization.Loc.T("OfferteManagerForm_Msg_NoApiBaseUrl"),
                        MiniCAD.Localization.Loc.T("OfferteManagerForm_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return False
                End If
            ElseIf String.IsNullOrWhiteSpace(AppSettings.AsOfferteConnectionString) Then
                MessageBox.Show(
                    MiniCAD.Localization.Loc.T("OfferteManagerForm_Msg_NoConnectionString"),
                    MiniCAD.Localization.Loc.T("OfferteManagerForm_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If
            Return True
        End Function

        ' ══════════════════════════════════════════════════════════════
        '  Handlers dei bottoni toolbar (firma standard: EventArgs)
        ' ══════════════════════════════════════════════════════════════

        ' Pulsante "Nuovo": specifica un Capitolo Padre esistente
        Private Sub OnNewOffer(sender As Object, e As EventArgs)
            If Not CheckPrerequisites() Then Exit Sub

            Dim parentFatherIdx As Integer
            Dim offerName As String
            Dim headerInfo As OfferteRepository.OfferHeaderInfo
            ' The dialog supplies the parent, the name and the header data for the new offer.
            Using dlg As New CreaOffertaDialog(MiniCAD.Localization.Loc.T("OfferteManagerForm_Default_OfferName"))
                If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
                parentFatherIdx = dlg.SelectedParentFather
                offerName = dlg.OfferName
                headerInfo = dlg.HeaderInfo
            End Using

            ' Crea l'Offerta in DB SUBITO (senza capitoli/articoli)
            ' così da poter aprire una tab collegata a un Idx reale.
            Try
                Cursor.Current = Cursors.WaitCursor

                Dim targetOfferIdx As Integer

                If AppSettings.AsOfferteUsesApi Then
                    Dim lic = LicenseGate.CurrentLicense
                    ' Capitoli vuoti: viene creata solo l'intestazione; Salva popola.
                    targetOfferIdx = AcadSelectorApiClient.CreateOfferta(
                        AppSettings.AsOfferteApiBaseUrl,
                        lic.ApiKey, lic.TableName, lic.CodiceCliente,
                        parentFatherIdx, offerName,
                        New List(Of CreateOffertaCapitolo)(),
                        headerInfo).OfferIdx
                Else
                    Using dbConn As New SqlConnection(AppSettings.AsOfferteConnectionString)
                        dbConn.Open()
                        ' Only the offer header is created and committed here; chapters and
                        ' articles are written by a later Save.
                        Using tx = dbConn.BeginTransaction()
                            targetOfferIdx = OfferteRepository.InsertOffer(
                                dbConn, tx, parentFatherIdx, offerName, headerInfo)
                            tx.Commit()
                        End Using
                    End Using
                End If

                ' Apre la tab vuota: dirty=false perché l'Offerta è già salvata.
                ' L'utente poi aggiungerà capitoli e articoli dal menu contestuale.
                Dim state = GetOrCreateTab(targetOfferIdx, offerName)
                state.Dirty = False
                _tabs.SelectedTab = state.Page

            Catch ex As Exception
                MessageBox.Show(MiniCAD.Localization.Loc.T("OfferteManagerForm_Msg_SaveError", ex.Message),
                                MiniCAD.Localization.Loc.T("OfferteManagerForm_Title"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                Cursor.Current = Cursors.Default
            End Try
        End Sub

        ' Carica un'offerta esistente in una nuova tab (Apri)
        Private Sub OnOpenOffer(sender As Object, e As EventArgs)
            If Not CheckPrerequisites() Then Exit Sub

            Using dlg As New OffertaLinkPickerDialog()
                If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
                ' A non-positive id from the dialog is treated as no choice.
                If dlg.SelectedOfferIdx <= 0 Then Exit Sub
                LoadOfferIntoTab(dlg.SelectedOfferIdx, dlg.SelectedOfferName)
            End Using
        End Sub

        ' Salva la tab corrente sull'offerta collegata
        Private Sub OnSave(sender As Object, e As EventArgs)
            Dim state = CurrentTabState()
            If state Is Nothing Then Exit Sub
            SaveState(state)
        End Sub

        ' Salva la tab corrente come NUOVA Offerta (copia con nome diverso).
        ' Ricrea capitoli e articoli sulla copia.
        Private Sub OnSaveAs(sender As Object, e As EventArgs)
            Dim state = CurrentTabState()
            If state Is Nothing Then Exit Sub

            ' The suggested name is the current name followed by " - copia"; Cancel or a blank
            ' name stops here.
            Dim newName = InputBox(
                MiniCAD.Localization.Loc.T("OfferteManagerForm_Input_SaveAsName"),
                MiniCAD.Localization.Loc.T("OfferteManagerForm_Input_SaveAsTitle"),
                state.OfferName & " - copia")
            If String.IsNullOrWhiteSpace(newName) Then Exit Sub

            newName = newName.Trim()
            Try
                Cursor.Current = Cursors.WaitCursor

                Dim newOfferIdx As Integer

                If AppSettings.AsOfferteUsesApi Then
                    ' Recupera il Capitolo Padre originale per crearla nello stesso sottosistema.
                    Dim lic = LicenseGate.CurrentLicense
                    ' The copy is created under the same parent as the original, so the parent is
                    ' fetched first.
                    Dim originalFather = AcadSelectorApiClient.GetOfferForEdit(
                        AppSettings.AsOfferteApiBaseUrl, lic.ApiKey,
                        lic.TableName, lic.CodiceCliente, state.OfferIdx).Father
                    newOfferIdx = AcadSelectorApiClient.CreateOfferta(
                        AppSettings.AsOfferteApiBaseUrl, lic.ApiKey,
                        lic.TableName, lic.CodiceCliente,
                        originalFather, newName,
                        New List(Of CreateOffertaCapitolo)(),
                        CType(Nothing, OfferteRepository.OfferHeaderInfo)).OfferIdx
                    ' forceInsertAll inserts every row under the copy and overwrites the tab's ids
                    ' with the copy's ids. applyDeletes is False, so queued deletes are not sent.
                    SaveTabViaApi(newOfferIdx, state, forceInsertAll:=True, applyDeletes:=False)
                Else
                    Using dbConn As New SqlConnection(AppSettings.AsOfferteConnectionString)
                        dbConn.Open()
                        ' Leggi il Capitolo Padre originale per crearla sullo stesso sottosistema.
                        Dim originalFather = OfferteRepository.GetOfferFather(dbConn, state.OfferIdx)
                        Using tx = dbConn.BeginTransaction()
                            Dim ids = SaveIds(state)
                            Try
                                ' Creating the offer and inserting its rows share one transaction,
                                ' so if any insert fails the copy is rolled back as well.
                                newOfferIdx = OfferteRepository.InsertOffer(dbConn, tx, originalFather, newName, CType(Nothing, OfferteRepository.OfferHeaderInfo))
                                SaveTabToDb(dbConn, tx, newOfferIdx, state, forceInsertAll:=True, applyDeletes:=False)
                                tx.Commit()
                            Catch
                                tx.Rollback()
                                RestoreIds(state, ids)
                                Throw
                            End Try
                        End Using
                    End Using
                End If

                ' Aggiorna la tab corrente per puntare alla nuova Offerta
                state.PendingDeletes.Clear()
                ' From here on the tab edits the copy. The cleared delete queue held ids of the
                ' original offer, which this save did not touch.
                state.OfferIdx = newOfferIdx
                state.OfferName = newName
                ' The tab header shows the new name, and the cleared flag removes the unsaved
                ' marker.
                state.Page.Text = newName
                state.Dirty = False
                _tabs.Invalidate()
                MessageBox.Show(MiniCAD.Localization.Loc.T("OfferteManagerForm_Msg_SavedAs", newName),
                                MiniCAD.Localization.Loc.T("OfferteManagerForm_Title"), MessageBoxButtons.OK, MessageBoxIcon.Information)

            Catch ex As Exception
                MessageBox.Show(MiniCAD.Localization.Loc.T("OfferteManagerForm_Msg_SaveError", ex.Message),
                                MiniCAD.Localization.Loc.T("OfferteManagerForm_Title"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                Cursor.Current = Cursors.Default
            End Try
        End Sub

        ' Pulsante "Stampa": stampa l'Offerta dal database
        Private Sub OnPrintButtonClick(sender As Object, e As EventArgs)
            ' Only the form and Nothing are passed, so nothing from the open tabs is handed to the
            ' printer.
            OffertaReportPrinter.PrintFromDatabase(Me, Nothing)
        End Sub

    End Class
End Namespace
