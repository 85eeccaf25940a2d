Imports System.Drawing
Imports System.Windows.Forms
Imports MiniCAD.Localization

Namespace MiniCAD.Forms
    ''' <summary>
    ''' Finestra di avviso apparsa all'avvio del programma.
    ''' Ha: barra superiore personalizzata (senza bottone massimizza/minimizza),
    '''   cornice blu di 2 px prodotta dal colore di sfondo del form.
    ''' Il bottone Chiudi è abilitato soltanto se la checkbox è spuntata.
    ''' L'utente non può chiuderla finché la checkbox non è spuntata.
    ''' La superficie di avviso contiene una textbox read-only, senza tab stop,
    ''' con il testo del messaggio.
    ''' </summary>
    Friend Class AvvisoForm
        Inherits Form

        Private _chkLetto As CheckBox
        Private _btnChiudi As Button

        ' Drag
        Private _dragging As Boolean
        Private _dragOffset As Point

        Private Shared ReadOnly BodyColor As Color = Color.FromArgb(32, 32, 42)
        Private Shared ReadOnly BarColor As Color = Color.FromArgb(202, 202, 240)
        Private Shared ReadOnly BarTextColor As Color = Color.FromArgb(30, 30, 45)
        Private Shared ReadOnly BorderColor As Color = Color.Blue
        Private Shared ReadOnly TextColor As Color = Color.FromArgb(225, 225, 235)

        Public Sub New(messaggio As String)
            ' Niente bordi Windows nativi: li creiamo noi col colore di sfondo
            FormBorderStyle = FormBorderStyle.None
            StartPosition = FormStartPosition.CenterScreen
            TopMost = True

            ' Il form è la cornice (2px blu): il pannello del corpo riempie l'area interna
            BackColor = BorderColor
            Padding = New Padding(2)
            ClientSize = New Size(440, 300)

            Dim pnlBody As New Panel With {
                .Dock = DockStyle.Fill,
                .BackColor = BodyColor
            }

            ' Textbox read-only, senza tab stop, con il testo
            Dim txtMessaggio As New TextBox With {
                .Text = messaggio,
                .Multiline = True,
                .ReadOnly = True,
                .TabStop = False,
                .BorderStyle = BorderStyle.None,
                .ScrollBars = ScrollBars.Vertical,
                .BackColor = BodyColor,
                .ForeColor = TextColor,
                .Font = New Font("Segoe UI", 10.0F),
                .Location = New Point(16, 16),
                .Size = New Size(408, 160)
            }
            pnlBody.Controls.Add(txtMessaggio)

            ' Checkbox
            _chkLetto = New CheckBox With {
                .Text = Loc.T("AvvisoForm_ChkLetto"),
                .ForeColor = TextColor,
                .Location = New Point(16, 190),
                .AutoSize = True
            }
            AddHandler _chkLetto.CheckedChanged, AddressOf OnCheckedChanged
            pnlBody.Controls.Add(_chkLetto)

            ' Bottone Chiudi
            _btnChiudi = New Button With {
                .Text = Loc.T("Common_Close"),
                .FlatStyle = FlatStyle.Flat,
                .BackColor = Color.FromArgb(60, 60, 78),
                .ForeColor = Color.White,
                .Location = New Point(336, 216),
                .Width = 88,
                .Enabled = False
            }
            _btnChiudi.FlatAppearance.BorderSize = 0
            AddHandler _btnChiudi.Click, Sub() Me.Close()
            pnlBody.Controls.Add(_btnChiudi)

            ' Aggiungi i pannelli: barra in cima, corpo a riempire
            Me.Controls.Add(pnlBody)
            Me.Controls.Add(BuildTopBar())

            AcceptButton = _btnChiudi
            ActiveControl = _chkLetto
        End Sub

        Private Function BuildTopBar() As Panel
            Dim bar As New Panel With {
                .Dock = DockStyle.Top,
                .Height = 40,
                .BackColor = BarColor
            }

            Dim lblTitle As New Label With {
                .Text = Loc.T("AvvisoForm_Title"),
                .Font = New Font("Segoe UI", 11.0F, FontStyle.Bold),
                .ForeColor = BarTextColor,
                .AutoSize = True,
                .Location = New Point(16, 10),
                .BackColor = Color.Transparent
            }

            ' La X chiude la finestra (la stessa cosa del bottone Chiudi).
            Dim btnChiudi As New Button With {
                .Text = "✕",
                .FlatStyle = FlatStyle.Flat,
                .Size = New Size(40, 40),
                .Dock = DockStyle.Right,
                .BackColor = BarColor,
                .ForeColor = BarTextColor,
                .Font = New Font("Segoe UI", 10.0F),
                .Cursor = Cursors.Hand
            }
            btnChiudi.FlatAppearance.BorderSize = 0
            btnChiudi.FlatAppearance.MouseOverBackColor = Color.FromArgb(180, 40, 40)
            AddHandler btnChiudi.MouseEnter, Sub(s, ev) CType(s, Button).ForeColor = Color.White
            AddHandler btnChiudi.MouseLeave, Sub(s, ev) CType(s, Button).ForeColor = BarTextColor
            AddHandler btnChiudi.Click, Sub() Me.Close()

            ' Drag della finestra trascinando la barra
            AddHandler bar.MouseDown, AddressOf TopBar_MouseDown
            AddHandler bar.MouseMove, AddressOf TopBar_MouseMove
            AddHandler bar.MouseUp, AddressOf TopBar_MouseUp
            AddHandler lblTitle.MouseDown, AddressOf TopBar_MouseDown
            AddHandler lblTitle.MouseMove, AddressOf TopBar_MouseMove
            AddHandler lblTitle.MouseUp, AddressOf TopBar_MouseUp

            bar.Controls.Add(lblTitle)
            bar.Controls.Add(btnChiudi)
            Return bar
        End Function

        Private Sub TopBar_MouseDown(sender As Object, e As MouseEventArgs)
            If e.Button = MouseButtons.Left Then
                _dragging = True
                Dim screenPt As Point = CType(sender, Control).PointToScreen(e.Location)
                _dragOffset = New Point(screenPt.X - Me.Left, screenPt.Y - Me.Top)
            End If
        End Sub

        Private Sub TopBar_MouseMove(sender As Object, e As MouseEventArgs)
            If _dragging Then
                Dim p As Point = CType(sender, Control).PointToScreen(e.Location)
                Me.Location = New Point(p.X - _dragOffset.X, p.Y - _dragOffset.Y)
            End If
        End Sub

        Private Sub TopBar_MouseUp(sender As Object, e As MouseEventArgs)
            _dragging = False
        End Sub

        Private Sub OnCheckedChanged(sender As Object, e As EventArgs)
            _btnChiudi.Enabled = _chkLetto.Checked
            If _chkLetto.Checked Then
                _btnChiudi.BackColor = Color.FromArgb(42, 92, 152)
            Else
                _btnChiudi.BackColor = Color.FromArgb(60, 60, 78)
            End If
        End Sub

        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            ' Impedisce la chiusura da parte dell'utente finché la checkbox non è spuntata
            If Not _chkLetto.Checked AndAlso e.CloseReason = CloseReason.UserClosing Then
                e.Cancel = True
            Else
                MyBase.OnFormClosing(e)
            End If
        End Sub

    End Class
End Namespace
