' Modal picker that lets the user browse folders under a fixed root and choose one .dwg file,
' whose full path ends up in SelectedFilePath when the dialog closes with OK. The folder tree is
' filled lazily: every folder node gets a placeholder child so it shows an expand glyph, and
' OnBeforeExpand swaps that placeholder for the real subfolders the first time the node is
' expanded. Selecting a folder fills the file list through OnFolderSelected, and selecting a file
' enables the OK button. OnFormClosing copies the chosen item's path, or blocks an OK close when
' nothing is selected.
Imports System.IO

Namespace MiniCAD.Forms

    ''' <summary>
    ''' Finestra navigazione file DWG partendo dalla root C:\.
    ''' </summary>
    Friend Class DwgFileBrowserForm

        ''' <summary>
        ''' Fixed root; the tree never shows anything above it.
        ''' </summary>
        Private Const RootPath As String = "C:\"

        ''' <summary>
        ''' Stays empty unless the form closes with OK and a file selected; OnFormClosing is the
        ''' only place that sets it.
        ''' </summary>
        Public Property SelectedFilePath As String = String.Empty

        Public Sub New()
            Text = Localization.Loc.T("DwgFileBrowserForm_Title")
            ClientSize = New Size(620, 480)
            MinimumSize = New Size(480, 360)
            StartPosition = FormStartPosition.CenterParent
            FormBorderStyle = FormBorderStyle.SizableToolWindow
            BackColor = Color.FromArgb(40, 40, 55)
            ForeColor = Color.White
            ' BuildUI must run first because LoadRoot writes to the tree and label it creates.
            BuildUI()
            LoadRoot()
        End Sub

        Private Sub BuildUI()
            ' --- Albero cartelle ---
            _tree = New TreeView With {
                .Location = New Point(8, 8),
                .Size = New Size(230, 400),
                .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left,
                .BackColor = Color.FromArgb(35, 35, 50),
                .ForeColor = Color.White,
                .BorderStyle = BorderStyle.FixedSingle,
                .HideSelection = False,
                .FullRowSelect = True
            }
            ' Expansion loads child folders on demand, and selection drives the file list.
            AddHandler _tree.BeforeExpand, AddressOf OnBeforeExpand
            AddHandler _tree.AfterSelect, AddressOf OnFolderSelected

            ' --- Lista file DWG ---
            _list = New ListView With {
                .Location = New Point(246, 8),
                .Size = New Size(366, 400),
                .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right,
                .View = View.Details,
                .FullRowSelect = True,
                .MultiSelect = False,
                .HideSelection = False,
                .BackColor = Color.FromArgb(28, 28, 40),
                .ForeColor = Color.White,
                .BorderStyle = BorderStyle.FixedSingle
            }
            _list.Columns.Add(Localization.Loc.T("DwgFileBrowserForm_Column_Name"), 340)
            ' OK follows the list selection so it cannot be pressed with nothing chosen;
            ' OnFolderSelected also disables it whenever the list is cleared.
            AddHandler _list.SelectedIndexChanged, Sub() _btnOk.Enabled = (_list.SelectedItems.Count > 0)
            ' Double-click is a shortcut for OK; OnFormClosing still reads the selection to fill
            ' SelectedFilePath.
            AddHandler _list.DoubleClick, Sub()
                                              If _list.SelectedItems.Count > 0 Then
                                                  DialogResult = DialogResult.OK
                                                  Close()
                                              End If
                                          End Sub

            ' --- Label info ---
            _lblInfo = New Label With {
                .Text = "",
                .Location = New Point(8, 414),
                .Size = New Size(604, 34),
                .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right,
                .ForeColor = Color.FromArgb(140, 200, 255),
                .Font = New Font("Segoe UI", 8.5F)
            }

            ' --- Bottoni ---
            _btnOk = New Button With {
                .Text = Localization.Loc.T("DwgFileBrowserForm_Btn_Select"),
                .Size = New Size(110, 30),
                .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right,
                .FlatStyle = FlatStyle.Flat,
                .BackColor = Color.FromArgb(55, 95, 145),
                .ForeColor = Color.White,
                .DialogResult = DialogResult.OK,
                .Enabled = False
            }
            _btnCancel = New Button With {
                .Text = Localization.Loc.T("Common_Cancel"),
                .Size = New Size(95, 30),
                .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right,
                .FlatStyle = FlatStyle.Flat,
                .BackColor = Color.FromArgb(80, 55, 55),
                .ForeColor = Color.White,
                .DialogResult = DialogResult.Cancel
            }
            For Each btn In {_btnOk, _btnCancel}
                DirectCast(btn, Button).FlatAppearance.BorderColor = Color.FromArgb(80, 100, 130)
            Next

            ' Enter and Esc map to the two buttons, and each button's DialogResult closes the form
            ' with that result.
            AcceptButton = _btnOk
            CancelButton = _btnCancel

            ' Buttons are kept bottom-right by hand: with the initial 620x480 client area, y = 480
            ' - 19 - 30 = 431, Cancel goes to x 507 and OK to x 391, leaving 6 pixels between OK's
            ' right edge (501) and Cancel.
            AddHandler Resize, Sub()
                                   Dim y = ClientSize.Height - 19 - _btnCancel.Height
                                   _btnCancel.Location = New Point(ClientSize.Width - 113, y)
                                   _btnOk.Location = New Point(ClientSize.Width - 229, y)
                               End Sub

            Controls.AddRange({_tree, _list, _lblInfo, _btnOk, _btnCancel})
            ' Same placement as the Resize handler, applied once now because the client size was
            ' set before that handler was attached.
            Dim initY = ClientSize.Height - 19 - _btnCancel.Height
            _btnCancel.Location = New Point(ClientSize.Width - 113, initY)
            _btnOk.Location = New Point(ClientSize.Width - 229, initY)
        End Sub

        Private Sub LoadRoot()
            ' If the root is missing the tree stays empty and only the label tells the user why.
            If Not Directory.Exists(RootPath) Then
                _lblInfo.Text = Localization.Loc.T("DwgFileBrowserForm_Msg_RootNotFound", RootPath)
                Return
            End If
            ' Tag holds the full path; a real folder has a path here, while the placeholder's Tag
            ' is Nothing.
            Dim rootNode As New TreeNode(RootPath) With {.Tag = RootPath}
            AddDummyChild(rootNode)
            _tree.Nodes.Add(rootNode)
            ' Expanding raises BeforeExpand, so the first level of subfolders is loaded straight
            ' away.
            rootNode.Expand()
        End Sub

        ''' <summary>
        ''' The "..." child exists only to make the node expandable and is recognised by its Nothing
        ''' Tag.
        ''' </summary>
        Private Shared Sub AddDummyChild(node As TreeNode)
            node.Nodes.Add(New TreeNode("...") With {.Tag = Nothing})
        End Sub

        Private Sub OnBeforeExpand(sender As Object, e As TreeViewCancelEventArgs)
            Dim node = e.Node
            ' Only a node whose sole child is the placeholder gets loaded, so each folder is read
            ' once and later expansions reuse the nodes already built.
            If node.Nodes.Count = 1 AndAlso node.Nodes(0).Tag Is Nothing Then
                ' Placeholder removed before reading; if reading fails the node is left with no
                ' children and is not retried.
                node.Nodes.Clear()
                Dim folderPath = CType(node.Tag, String)
                ' Denied or unreadable folders are silently left empty instead of raising an
                ' error.
                Try
                    ' Subfolders sorted by name; each gets its own placeholder so it can be
                    ' expanded in turn.
                    For Each dirPath In Directory.GetDirectories(folderPath).OrderBy(Function(d) Path.GetFileName(d))
                        Dim child As New TreeNode(Path.GetFileName(dirPath)) With {.Tag = dirPath}
                        AddDummyChild(child)
                        node.Nodes.Add(child)
                    Next
                Catch ex As UnauthorizedAccessException
                Catch ex As IOException
                End Try
            End If
        End Sub

        Private Sub OnFolderSelected(sender As Object, e As TreeViewEventArgs)
            ' List and OK are reset first, so an empty or unreadable folder never leaves stale
            ' files selectable.
            _list.Items.Clear()
            _btnOk.Enabled = False

            Dim node = e.Node
            ' Guards against a node without a path, such as the placeholder.
            If node Is Nothing OrElse node.Tag Is Nothing Then Return

            Dim folderPath = CType(node.Tag, String)
            Try
                ' Only .dwg files directly in this folder, not in subfolders, sorted by name
                ' without extension.
                Dim files = Directory.GetFiles(folderPath, "*.dwg").OrderBy(Function(f) Path.GetFileNameWithoutExtension(f)).ToArray()
                For Each f In files
                    ' Shown without extension; the Tag keeps the full path that OnFormClosing
                    ' returns.
                    Dim item As New ListViewItem(Path.GetFileNameWithoutExtension(f)) With {.Tag = f}
                    _list.Items.Add(item)
                Next
                _lblInfo.Text = If(files.Length = 0,
                    Localization.Loc.T("DwgFileBrowserForm_Msg_NoDwgInFolder"),
                    Localization.Loc.T("DwgFileBrowserForm_Msg_DwgFound", files.Length))
            Catch ex As UnauthorizedAccessException
                ' Access denied gets its own message; any other IO error just blanks the label.
                _lblInfo.Text = Localization.Loc.T("DwgFileBrowserForm_Msg_AccessDenied")
            Catch ex As IOException
                _lblInfo.Text = ""
            End Try
        End Sub

        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            ' Only OK closes are checked; Cancel or closing the window leaves SelectedFilePath
            ' empty.
            If DialogResult = DialogResult.OK Then
                If _list.SelectedItems.Count = 0 OrElse _list.SelectedItems(0).Tag Is Nothing Then
                    ' An OK close with no selected file is refused, and the dialog stays open.
                    e.Cancel = True
                Else
                    SelectedFilePath = CType(_list.SelectedItems(0).Tag, String)
                End If
            End If
            MyBase.OnFormClosing(e)
        End Sub
    End Class
End Namespace
