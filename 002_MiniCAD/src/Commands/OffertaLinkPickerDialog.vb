' Modal picker that loads a tree of parts and offer folders and lets the user choose one folder.
' The data comes either from a web API, using the current license's credentials, or from a direct
' SQL connection. Parts become nested branch nodes and folders become leaves, and every node
' carries a LinkNodeTag in which only folder tags have IsOffer set. Selecting a node copies its
' tag into _selectedTag, which drives the OK button and the SelectedOfferIdx and SelectedOfferName
' values the caller reads after the dialog returns OK.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports MiniCAD.Localization
Imports MiniCADLicensing

Namespace MiniCAD.Commands
''' <summary>Modal dialog for picking an AS/Offerte folder when connecting a drawing to an offer.</summary>
Friend Class OffertaLinkPickerDialog

    ''' <summary>
    ''' Per-node payload: Idx is the record's own index, used as the Father key of its children, and
    ''' IsOffer marks the folder nodes that may be chosen.
    ''' </summary>
    Private Class LinkNodeTag
        Public Property IsOffer As Boolean
        Public Property Idx As Integer
        Public Property Nome As String = ""
    End Class

    Private _selectedTag As LinkNodeTag

    ''' <summary>Idx of the selected offer folder (Father=0). Returns 0 if nothing is selected.</summary>
    Public ReadOnly Property SelectedOfferIdx() As Integer
        Get
            Dim tag = _selectedTag
            ' A non-offer selection, whether the root or a part, reads as 0 just like no
            ' selection.
            Return If(tag IsNot Nothing AndAlso tag.IsOffer, tag.Idx, 0)
        End Get
    End Property

    ''' <summary>Name of the selected offer folder. Empty string if nothing is selected.</summary>
    Public ReadOnly Property SelectedOfferName() As String
        Get
            Dim tag = _selectedTag
            Return If(tag IsNot Nothing AndAlso tag.IsOffer, tag.Nome, "")
        End Get
    End Property

    Public Sub New()
        Text = Loc.T("SyncOffertaCommand_LinkDialog_Title")
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(360, 340)
        MaximizeBox = False
        MinimizeBox = False
        BackColor = Color.FromArgb(40, 40, 55)
        ForeColor = Color.White

        Dim lblInstr As New Label()
        lblInstr.Text = Loc.T("SyncOffertaCommand_LinkDialog_Instructions")
        lblInstr.Location = New Point(12, 10)
        lblInstr.Size = New Size(336, 34)
        lblInstr.ForeColor = Color.LightGray

        _tree = New TreeView()
        _tree.Location = New Point(12, 50)
        _tree.Size = New Size(336, 236)
        _tree.BackColor = Color.FromArgb(45, 45, 60)
        _tree.ForeColor = Color.White
        _tree.BorderStyle = BorderStyle.FixedSingle
        _tree.HideSelection = False

        AddHandler _tree.AfterSelect,
            Sub(s, e)
                Dim tag = TryCast(_tree.SelectedNode?.Tag, LinkNodeTag)
                ' Kept apart from the tree: under Mono the tree loses its selection when the
                ' dialog closes, before the caller reads the choice.
                _selectedTag = tag
                ' OK is clickable only while a folder node is selected.
                _btnOk.Enabled = tag IsNot Nothing AndAlso tag.IsOffer
            End Sub

        AddHandler _tree.NodeMouseDoubleClick,
            Sub(sender, e)
                ' Setting the selection first raises AfterSelect, so _selectedTag holds the
                ' double-clicked folder before the dialog closes. Double-clicking a part only
                ' selects it.
                _tree.SelectedNode = e.Node
                Dim t = TryCast(e.Node.Tag, LinkNodeTag)
                If t IsNot Nothing AndAlso t.IsOffer Then
                    DialogResult = DialogResult.OK
                    Me.Close()
                End If
            End Sub

        _btnOk = New Button()
        _btnOk.Text = Loc.T("SyncOffertaCommand_LinkDialog_ConnectButton")
        _btnOk.Location = New Point(168, 296)
        _btnOk.Width = 88
        _btnOk.Height = 30
        ' Clicking OK closes the modal dialog with OK through the button's DialogResult.
        _btnOk.DialogResult = DialogResult.OK
        _btnOk.FlatStyle = FlatStyle.Flat
        _btnOk.Enabled = False
        _btnOk.BackColor = Color.FromArgb(55, 90, 145)
        _btnOk.ForeColor = Color.White

        Dim btnCancel As New Button()
        btnCancel.Text = Loc.T("Common_Cancel")
        btnCancel.Location = New Point(260, 296)
        btnCancel.Width = 88
        btnCancel.Height = 30
        btnCancel.DialogResult = DialogResult.Cancel
        btnCancel.FlatStyle = FlatStyle.Flat
        btnCancel.BackColor = Color.FromArgb(55, 55, 70)
        btnCancel.ForeColor = Color.LightGray

        AcceptButton = _btnOk
        CancelButton = btnCancel

        Controls.AddRange(New Control() {lblInstr, _tree, _btnOk, btnCancel})

        ' Called last, after _tree exists and its handlers are attached.
        LoadTree()
    End Sub

    Private Sub LoadTree()
        ' The root is not an offer and has Idx -1, so selecting it never enables OK.
        Dim rootNode As New TreeNode("Contoso") With {
            .Tag = New LinkNodeTag() With {.IsOffer = False, .Idx = -1}
        }
        Try
            Dim parts As List(Of OfferteRepository.OffertaPart)
            Dim folders As List(Of OfferteRepository.OffertaFolder)
            ' Both branches fill the same two lists, and any failure in the connection or the
            ' calls lands in the Catch below.
            If Drawing.AppSettings.AsOfferteUsesApi Then
                Dim lic = Licensing.LicenseGate.CurrentLicense
                parts = MiniCADLicensing.AcadSelectorApiClient.GetParts(
                            Drawing.AppSettings.AsOfferteApiBaseUrl, lic.ApiKey, lic.TableName, lic.CodiceCliente)
                folders = MiniCADLicensing.AcadSelectorApiClient.GetFolders(
                            Drawing.AppSettings.AsOfferteApiBaseUrl, lic.ApiKey, lic.TableName, lic.CodiceCliente)
            Else
                Using conn = New System.Data.SqlClient.SqlConnection(Drawing.AppSettings.AsOfferteConnectionString)
                    conn.Open()
                    parts   = OfferteRepository.GetParts(conn)
                    folders = OfferteRepository.GetFolders(conn)
                End Using
            End If
            ' Grouping by Father lets AddChildren fetch the children of one parent. A lookup
            ' yields an empty sequence for an index with no children, which ends the recursion.
            Dim partsByFather   = parts.ToLookup(Function(p) p.Father)
            Dim foldersByFather = folders.ToLookup(Function(f) f.Father)
            AddChildren(rootNode, -1, partsByFather, foldersByFather)
            ' Records whose Father is -1 or 0 are both treated as top level and hang directly
            ' under the root.
            AddChildren(rootNode, 0, partsByFather, foldersByFather)
        Catch ex As Exception
            ' After an error the dialog still opens, showing the root and any nodes that were
            ' added before the failure.
            MessageBox.Show(Loc.T("SyncOffertaCommand_Msg_LoadFoldersError", ex.Message), Loc.T("SyncOffertaCommand_Title"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
        _tree.Nodes.Add(rootNode)
        rootNode.ExpandAll()
    End Sub

    Private Shared Sub AddChildren(parentNode As TreeNode, fatherIdx As Integer,
                                    partsByFather As ILookup(Of Integer, OfferteRepository.OffertaPart),
                                    foldersByFather As ILookup(Of Integer, OfferteRepository.OffertaFolder))
        ' Under each parent, parts come first and folders after, each sorted by name ignoring
        ' case, so parts "b" and "A" list as "A", "b".
        For Each p In partsByFather(fatherIdx).OrderBy(Function(x) x.Nome, StringComparer.OrdinalIgnoreCase)
            Dim pn As New TreeNode(p.Nome) With {
                .Tag = New LinkNodeTag() With {.IsOffer = False, .Idx = p.Idx, .Nome = p.Nome}
            }
            parentNode.Nodes.Add(pn)
            ' Only parts recurse, so folders are always leaves. A part's children are the parts
            ' and folders whose Father equals its Idx.
            AddChildren(pn, p.Idx, partsByFather, foldersByFather)
        Next
        For Each f In foldersByFather(fatherIdx).OrderBy(Function(x) x.Nome, StringComparer.OrdinalIgnoreCase)
            Dim fn As New TreeNode(f.Nome) With {
                .Tag = New LinkNodeTag() With {.IsOffer = True, .Idx = f.Idx, .Nome = f.Nome}
            }
            parentNode.Nodes.Add(fn)
        Next
    End Sub

End Class
End Namespace
