' Modal dialog that asks for an offer name, a destination folder chosen from a tree of offer
' parts, and optional header details edited in a child dialog. The constructor builds the controls
' and then calls LoadTree. LoadTree fetches the parts from the web API or straight from SQL
' Server, depending on settings, and nests them by their Father index. After the dialog closes,
' the caller reads OfferName, HeaderInfo and SelectedParentFather. SelectedParentFather is the Idx
' stored in the chosen node's Tag, or -1 for the fixed root.
Imports System.Data.SqlClient
Imports MiniCAD.Drawing
Imports MiniCAD.Localization
Imports MiniCADLicensing
Imports MiniCAD.Licensing

Namespace MiniCAD.Commands
    Partial Friend Class CreaOffertaDialog
        Inherits Form

        ''' <summary>
        ''' Stays Nothing until the user confirms the header dialog; cancelling that dialog keeps
        ''' whatever was accepted last.
        ''' </summary>
        Private _headerInfo As OfferteRepository.OfferHeaderInfo = Nothing

        ''' <summary>Kept apart from the tree: under Mono the tree loses its selection when the dialog closes.</summary>
        Private _selectedNode As TreeNode

        Public ReadOnly Property OfferName As String
            Get
                ' Trimmed, so "  Offerta 1 " comes back as "Offerta 1"; the OK button's enable
                ' rule ignores whitespace in the same way.
                Return _txtName.Text.Trim()
            End Get
        End Property

        ''' <summary>Info di intestazione inserite dall'utente.</summary>
        Public ReadOnly Property HeaderInfo As OfferteRepository.OfferHeaderInfo
            Get
                Return _headerInfo
            End Get
        End Property

        Public ReadOnly Property SelectedParentFather As Integer
            Get
                Dim node = _selectedNode
                ' No selection, or a node without a Tag, yields -1, the same value the root node
                ' carries.
                If node Is Nothing OrElse node.Tag Is Nothing Then Return -1
                ' Tag holds the part's Idx, set in AddChildParts, or -1 on the root.
                Return CInt(node.Tag)
            End Get
        End Property

        Public Sub New(defaultName As String)
            Text = Loc.T("CreaOffertaCommand_Caption_CreaOfferta")
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterParent
            ClientSize = New Size(420, 380)
            MaximizeBox = False
            MinimizeBox = False
            BackColor = Color.FromArgb(40, 40, 55)
            ForeColor = Color.White

            Dim lblTree As New Label With {
                .Text = Loc.T("CreaOffertaDialog_Label_DestinationFolder"),
                .Location = New Point(12, 10),
                .AutoSize = True,
                .ForeColor = Color.LightGray
            }

            _tree = New TreeView With {
                .Location = New Point(12, 32),
                .Size = New Size(396, 256),
                .BackColor = Color.FromArgb(45, 45, 60),
                .ForeColor = Color.White,
                .BorderStyle = BorderStyle.FixedSingle,
                .HideSelection = False
            }
            ' Every selection change overwrites _selectedNode, so the last node selected is the
            ' one reported.
            AddHandler _tree.AfterSelect, Sub(s, e) _selectedNode = e.Node

            Dim lblName As New Label With {
                .Text = Loc.T("CreaOffertaDialog_Label_OfferName"),
                .Location = New Point(12, 300),
                .AutoSize = True,
                .ForeColor = Color.LightGray
            }

            _txtName = New TextBox With {
                .Location = New Point(110, 297),
                .Width = 298,
                .Text = If(defaultName, ""),
                .BackColor = Color.FromArgb(55, 55, 70),
                .ForeColor = Color.White,
                .BorderStyle = BorderStyle.FixedSingle
            }
            ' OK stays enabled only while the name has non-whitespace text; Enter cannot confirm
            ' an empty name.
            AddHandler _txtName.TextChanged, Sub() _btnOk.Enabled = Not String.IsNullOrWhiteSpace(_txtName.Text)


            ' Starts disabled when defaultName is Nothing or blank, using the same test as the
            ' TextChanged handler.
            _btnOk = New Button With {
                .Text = Loc.T("CreaOffertaDialog_Button_Create"),
                .Location = New Point(228, 338),
                .Width = 88,
                .Height = 30,
                .DialogResult = DialogResult.OK,
                .FlatStyle = FlatStyle.Flat,
                .BackColor = Color.FromArgb(55, 90, 145),
                .ForeColor = Color.White,
                 .Enabled = Not String.IsNullOrWhiteSpace(defaultName)
            }
            Dim btnCancel As New Button With {
                .Text = Loc.T("Common_Cancel"),
                .Location = New Point(320, 338),
                .Width = 88,
                .Height = 30,
                .DialogResult = DialogResult.Cancel,
                .FlatStyle = FlatStyle.Flat,
                .BackColor = Color.FromArgb(55, 55, 70),
                .ForeColor = Color.LightGray
            }
            _btnOk.FlatAppearance.BorderColor = Color.FromArgb(80, 100, 130)
            btnCancel.FlatAppearance.BorderColor = Color.FromArgb(80, 100, 130)
            ' Enter and Escape trigger these buttons, and their DialogResult values close the
            ' dialog.
            AcceptButton = _btnOk
            CancelButton = btnCancel

            Dim btnIntestazione As New Button With {
                .Text = Loc.T("CreaOffertaDialog_Button_Intestazione"),
                .Location = New Point(12, 338),
                .Width = 130,
                .Height = 30,
                .FlatStyle = FlatStyle.Flat,
                .BackColor = Color.FromArgb(55, 55, 70),
                .ForeColor = Color.White
            }
            btnIntestazione.FlatAppearance.BorderColor = Color.FromArgb(80, 100, 130)
            ' The current header is passed in so the child dialog pre-fills it; only an OK result
            ' replaces _headerInfo.
            AddHandler btnIntestazione.Click, Sub()
                                                  Using dlg As New IntestazioneOffertaDialog(_headerInfo)
                                                      If dlg.ShowDialog(Me) = DialogResult.OK Then
                                                          _headerInfo = dlg.HeaderInfo
                                                      End If
                                                  End Using
                                              End Sub

            Controls.AddRange({lblTree, _tree, lblName, _txtName, btnIntestazione, _btnOk, btnCancel})
            LoadTree()
        End Sub

        ''' <summary>
        ''' The root "ALI" with Tag -1 is added to the tree even when loading fails. A failure shows
        ''' a warning, and the root keeps whatever children were added before the error.
        ''' </summary>
        Private Sub LoadTree()
            ' Nodo radice fisso "ALI"
            Dim rootNode As New TreeNode("ALI") With {.Tag = -1}

            Try
                Dim parts As List(Of OfferteRepository.OffertaPart)
                ' The API path takes the key, table name and customer code from the current
                ' license; the SQL path opens a connection that Using closes once the parts are
                ' read.
                If AppSettings.AsOfferteUsesApi Then
                    Dim lic = LicenseGate.CurrentLicense
                    parts = AcadSelectorApiClient.GetParts(AppSettings.AsOfferteApiBaseUrl, lic.ApiKey, lic.TableName, lic.CodiceCliente)
                Else
                    Using conn As New SqlConnection(AppSettings.AsOfferteConnectionString)
                        conn.Open()
                        parts = OfferteRepository.GetParts(conn)
                    End Using
                End If

                ' Groups parts by Father. Indexing a lookup with a key it lacks gives an empty
                ' sequence, so leaves end the recursion without extra checks. Parts with Father -1
                ' and Father 0 both become direct children of the root.
                Dim byFather = parts.ToLookup(Function(p) p.Father)

                ' Figli diretti della radice (Father = -1)
                AddChildParts(rootNode, -1, byFather)

                ' Figli di ALI (Father = 0, quelli che puntano ad ALI)
                AddChildParts(rootNode, 0, byFather)

            Catch ex As Exception
                MessageBox.Show(Loc.T("CreaOffertaDialog_Msg_TreeLoadError", ex.Message), Loc.T("CreaOffertaCommand_Caption_CreaOfferta"),
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try

            ' Added after the Try, so the tree always has at least the root.
            _tree.Nodes.Add(rootNode)
            rootNode.Expand()
            ' Preselects the root so the dialog opens with a destination already highlighted.
            _tree.SelectedNode = rootNode
        End Sub

        ''' <summary>
        ''' Builds the subtree depth-first. Siblings are sorted case-insensitively by Nome, each
        ''' node is tagged with its Idx, and each node is then filled with the parts whose Father
        ''' equals that Idx. Example: parts {Idx 5, Father -1} and {Idx 7, Father 5} give ALI &gt; 5
        ''' &gt; 7.
        ''' </summary>
        Private Shared Sub AddChildParts(parentNode As TreeNode,
                                         fatherIdx As Integer,
                                         byFather As ILookup(Of Integer, OfferteRepository.OffertaPart))
            For Each child In byFather(fatherIdx).OrderBy(Function(x) x.Nome, StringComparer.OrdinalIgnoreCase)
                Dim childNode As New TreeNode(child.Nome) With {.Tag = child.Idx}
                parentNode.Nodes.Add(childNode)
                AddChildParts(childNode, child.Idx, byFather)
            Next
        End Sub
    End Class
End Namespace
