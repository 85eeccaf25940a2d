' Modal picker for one of the block definitions passed to the constructor. The list shows each
' block by name and keeps the block object in the item's Tag. Every selection change updates
' SelectedBlock, the OK button, a caption label and a bitmap preview. The preview is drawn
' off-screen by RenderBlock, which fits the combined entity bounding boxes into the picture box
' size and draws each entity through a Viewport. The preview is redrawn whenever the picture box
' resizes. Callers read SelectedBlock after the dialog returns OK.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Namespace MiniCAD.Forms

    ''' <summary>
    ''' Dialogo modale per selezionare uno dei BlockDefinition disponibili nel documento.
    ''' Mostra un'anteprima grafica del cel selezionato renderizzando le sue EntityBase.
    ''' </summary>
    Friend Class CelSelectorForm

        Inherits Form

        ''' <summary>
        ''' Written only by the selection handler and is Nothing whenever no item is selected. The
        ''' OK button and double-click are enabled only while it holds a block.
        ''' </summary>
        Public Property SelectedBlock As Entities.BlockDefinition = Nothing

        ''' <summary>
        ''' Read once by PopulateList, so blocks added to the caller's list afterwards do not appear
        ''' in the dialog.
        ''' </summary>
        Private ReadOnly _blocks As List(Of Entities.BlockDefinition)

        Public Sub New(blocks As List(Of Entities.BlockDefinition))
            _blocks = blocks
            Text = Localization.Loc.T("CelSelectorForm_Title")
            Size = New Size(680, 500)
            MinimumSize = New Size(520, 400)
            StartPosition = FormStartPosition.CenterParent
            FormBorderStyle = FormBorderStyle.SizableToolWindow
            BackColor = Color.FromArgb(40, 40, 55)
            ForeColor = Color.White

            ' BuildUI must run first because PopulateList selects the first item, which fires the
            ' selection handler that uses the label, picture box and OK button created there.
            BuildUI()
            PopulateList()
        End Sub

        '' -- Costruzione UI --

        Private Sub BuildUI()
            Dim lblTitle As New Label With {
            .Text      = Localization.Loc.T("CelSelectorForm_Lbl_AvailableCells"),
            .Font      = New Font("Segoe UI", 9, FontStyle.Bold),
            .ForeColor = Color.LightGray,
            .Location  = New Point(8, 8),
            .AutoSize  = True
        }

            ' Anchored top, bottom and left, so the list grows only vertically while the preview
            ' beside it takes the extra width.
            _list = New ListView With {
            .Location        = New Point(8, 28),
            .Size            = New Size(284, 400),
            .Anchor          = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left,
            .BackColor       = Color.FromArgb(35, 35, 50),
            .ForeColor       = Color.White,
            .BorderStyle     = BorderStyle.FixedSingle,
            .View            = View.Details,
            .FullRowSelect   = True,
            .MultiSelect     = False,
            .HeaderStyle     = ColumnHeaderStyle.Nonclickable
        }
            _list.Columns.Add(Localization.Loc.T("CelSelectorForm_Col_CellName"), 276)
            ' SelectedIndexChanged drives all dependent state (block, caption, OK state, preview)
            ' through OnSelectionChanged.
            AddHandler _list.SelectedIndexChanged, AddressOf OnSelectionChanged
            AddHandler _list.DoubleClick, AddressOf OnListDoubleClick

            Dim lblPrev As New Label With {
            .Text      = Localization.Loc.T("CelSelectorForm_Lbl_Preview"),
            .Font      = New Font("Segoe UI", 9, FontStyle.Bold),
            .ForeColor = Color.LightGray,
            .Location  = New Point(300, 8),
            .AutoSize  = True
        }

            _pic = New PictureBox With {
            .Location    = New Point(300, 28),
            .Size        = New Size(364, 310),
            .Anchor      = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right,
            .BackColor   = Color.FromArgb(28, 28, 40),
            .BorderStyle = BorderStyle.FixedSingle,
            .SizeMode    = PictureBoxSizeMode.Zoom
        }
            ' The preview bitmap has a fixed pixel size, so it is re-rendered at the new size
            ' instead of being left to the Zoom stretch.
            AddHandler _pic.Resize, AddressOf OnPicResize

            _lblName = New Label With {
            .Text       = String.Empty,
            .ForeColor  = Color.FromArgb(140, 200, 255),
            .Location   = New Point(300, 346),
            .Size       = New Size(364, 48),
            .Anchor     = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right,
            .Font       = New Font("Segoe UI", 8.5F),
            .AutoEllipsis = True
        }

            ' Starts disabled; only OnSelectionChanged enables it, once a block is selected. Its
            ' DialogResult makes a click close the dialog with OK.
            _btnOk = New Button With {
            .Text            = Localization.Loc.T("CelSelectorForm_Btn_Insert"),
            .Size            = New Size(95, 30),
            .Anchor          = AnchorStyles.Bottom Or AnchorStyles.Right,
            .FlatStyle       = FlatStyle.Flat,
            .BackColor       = Color.FromArgb(55, 95, 145),
            .ForeColor       = Color.White,
            .DialogResult    = DialogResult.OK,
            .Enabled         = False
        }

            _btnCancel = New Button With {
            .Text            = Localization.Loc.T("Common_Cancel"),
            .Size            = New Size(95, 30),
            .Anchor          = AnchorStyles.Bottom Or AnchorStyles.Right,
            .FlatStyle       = FlatStyle.Flat,
            .BackColor       = Color.FromArgb(80, 55, 55),
            .ForeColor       = Color.White,
            .DialogResult    = DialogResult.Cancel
        }

            For Each btn In {_btnOk, _btnCancel}
                btn.FlatAppearance.BorderColor = Color.FromArgb(80, 100, 130)
            Next

            AcceptButton = _btnOk
            CancelButton = _btnCancel

            ' The buttons are positioned by hand from the client size. Cancel sits at width minus
            ' 103 (95 px button plus an 8 px margin). OK sits at width minus 204, leaving a 6 px
            ' gap before Cancel.
            AddHandler Me.Resize, Sub(s, ev)
                                      _btnCancel.Location = New Point(ClientSize.Width - 103, ClientSize.Height - 38)
                                      _btnOk.Location = New Point(ClientSize.Width - 204, ClientSize.Height - 38)
                                  End Sub

            Controls.AddRange({lblTitle, _list, lblPrev, _pic, _lblName, _btnOk, _btnCancel})

            ' The Resize handler only runs on later size changes, so the starting positions are
            ' set here once.
            _btnCancel.Location = New Point(ClientSize.Width - 103, ClientSize.Height - 38)
            _btnOk.Location = New Point(ClientSize.Width - 204, ClientSize.Height - 38)
        End Sub

        '' -- Popola la lista --

        Private Sub PopulateList()
            _list.BeginUpdate()
            For Each blk In _blocks
                Dim item As New ListViewItem(blk.Name) With {.Tag = blk}
                _list.Items.Add(item)
            Next
            _list.EndUpdate()
            ' Selecting the first item triggers OnSelectionChanged, so the dialog opens with a
            ' preview already shown; an empty block list leaves OK disabled.
            If _list.Items.Count > 0 Then _list.Items(0).Selected = True
        End Sub

        '' -- Gestione selezione --

        Private Sub OnSelectionChanged(sender As Object, e As EventArgs)
            ' ListView also raises this event when the old item is deselected before a new one is
            ' selected, so the empty case occurs briefly during a normal change as well as when
            ' nothing is selected.
            If _list.SelectedItems.Count = 0 Then
                ClearPreview()
                _lblName.Text = String.Empty
                Me.SelectedBlock = Nothing
                _btnOk.Enabled = False
                Exit Sub
            End If

            ' TryCast gives Nothing if the Tag is not a BlockDefinition. In that case OK stays
            ' disabled and the caption is blank.
            Dim sel = TryCast(_list.SelectedItems(0).Tag, Entities.BlockDefinition)
            Me.SelectedBlock = sel
            _btnOk.Enabled = (sel IsNot Nothing)
            _lblName.Text = If(sel IsNot Nothing, Localization.Loc.T("CelSelectorForm_Lbl_EntityCount", sel.Name, sel.Entities.Count), String.Empty)

            RenderPreview(sel)
        End Sub

        Private Sub OnListDoubleClick(sender As Object, e As EventArgs)
            ' Double-click counts as OK only when a block is selected. Setting DialogResult before
            ' Close makes ShowDialog return OK.
            If _btnOk.Enabled Then
                DialogResult = DialogResult.OK
                Close()
            End If
        End Sub

        Private Sub OnPicResize(sender As Object, e As EventArgs)
            If Me.SelectedBlock IsNot Nothing Then RenderPreview(Me.SelectedBlock)
        End Sub

        ''' <summary>
        ''' Renderizza le EntityBase di blk nel PictureBox calcolando il bounding box
        ''' complessivo e applicando un Viewport con fattore di zoom adattivo.
        ''' </summary>
        Private Sub RenderPreview(blk As Entities.BlockDefinition)
            ' The old image is cleared first, so a block with no entities shows an empty area
            ' instead of the previous block's picture.
            ClearPreview()
            If blk Is Nothing OrElse blk.Entities.Count = 0 Then Exit Sub
            _pic.Image = RenderBlock(blk, _pic.Width, _pic.Height)
        End Sub

        Private Sub ClearPreview()
            ' The image is detached before it is disposed, so the PictureBox never holds a
            ' disposed bitmap while it repaints.
            Dim old = _pic.Image : _pic.Image = Nothing : old?.Dispose()
        End Sub

        Private Shared Function RenderBlock(blk As Entities.BlockDefinition, w As Integer, h As Integer) As Bitmap
            ' Each side is clamped to at least 4 px because Bitmap rejects a zero size, which the
            ' picture box can report while it is collapsed.
            Dim bmp As New Bitmap(Math.Max(w, 4), Math.Max(h, 4))
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.FromArgb(28, 28, 40))
                ' Returns the cleared background for a missing or empty block. The bitmap is
                ' returned from inside the Using block, so only the Graphics is disposed.
                If blk Is Nothing OrElse blk.Entities.Count = 0 Then Return bmp

                ' Bounding box complessivo del blocco
                Dim minX = Double.MaxValue, minY = Double.MaxValue
                ' Starts from opposite extremes, so the first entity that has a box sets all four
                ' limits. Entities whose GetBoundingBox has no value are skipped.
                Dim maxX = Double.MinValue, maxY = Double.MinValue
                For Each ent In blk.Entities
                    Dim bb = ent.GetBoundingBox()
                    If bb.HasValue Then
                        If bb.Value.X < minX Then minX = bb.Value.X
                        If bb.Value.Y < minY Then minY = bb.Value.Y
                        If bb.Value.Right > maxX Then maxX = bb.Value.Right
                        If bb.Value.Bottom > maxY Then maxY = bb.Value.Bottom
                    End If
                Next
                ' If no entity gave a box, min stays at MaxValue and max at MinValue, so this test
                ' fails and the blank bitmap is returned. A flat extent gives the same result: a
                ' block holding only a horizontal line from (0,0) to (10,0) has maxY = minY = 0.
                If maxX <= minX OrElse maxY <= minY Then Return bmp

                g.SmoothingMode = SmoothingMode.AntiAlias
                ' The viewport uses the requested w and h, fitted to the combined box through
                ' ZoomToRect.
                Dim vp As New Drawing.Viewport(w, h)
                vp.ZoomToRect(minX, minY, maxX, maxY)

                For Each ent In blk.Entities
                    ' Each entity is drawn inside its own Try, so one entity that throws does not
                    ' stop the rest of the preview from being drawn.
                    Try : ent.Draw(g, vp) : Catch : End Try
                Next
            End Using
            ' The caller takes ownership of the bitmap. RenderPreview assigns it to the picture
            ' box, and ClearPreview disposes it when it is replaced.
            Return bmp
        End Function

    End Class

End Namespace
