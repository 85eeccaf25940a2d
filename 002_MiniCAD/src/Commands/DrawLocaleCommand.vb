' Runs a room-drawing command as a three-phase state machine. Activate shows LocaleSetupDialog to
' read a name and colour, and only a non-blank name moves the command on to perimeter input. Left
' clicks collect world-space vertices; a right click, Enter, Space or C closes them into a closed
' polyline. The next click positions the name text, and both entities go into a uniquely named
' block whose reference is added to the document. _phase, _vertices, _currentPt and
' _closedPolyline are shared between the input handlers and DrawPreview, which draws the rubber
' band or the text preview for the current phase.
Imports System.Drawing.Drawing2D
Imports MiniCAD.Drawing
Imports MiniCAD.Entities
Imports MiniCAD.Localization

Namespace MiniCAD.Commands
''' <summary>
''' Disegna una polilinea chiusa che delimita un locale dell'abitazione.
''' Prima di iniziare richiede il nome e il colore del locale tramite una casella di dialogo.
''' Al termine del perimetro attende un click per posizionare il testo con il nome,
''' quindi salva polilinea e testo come BLOCCO con punto base nel primo vertice.
''' </summary>
Public Class DrawLocaleCommand
    Inherits CommandBase

    ''' <summary>
    ''' The polyline, the text and the block reference all go on this layer. ClosePolyline makes
    ''' sure the layer exists before anything is assigned to it.
    ''' </summary>
    Public Const LocaliLayerName As String = "Locali"

    ' ── Fasi state-machine ────────────────────────────────────────────────────

    Private Enum Phase
        Dialog          ' chiede il nome e il colore (prima di iniziare)
        Polyline        ' raccoglie i vertici del perimetro
        TextPlacement   ' attende il click per posizionare il testo
    End Enum

    ''' <summary>
    ''' The input handlers only act in the Polyline and TextPlacement phases. Mouse and key input
    ''' other than Escape does nothing until Activate moves the phase past Dialog.
    ''' </summary>
    Private _phase As Phase = Phase.Dialog

    ' ── Stato raccolto ────────────────────────────────────────────────────────

    Private _localeName As String = ""
    Private _localeColor As Color = Color.Cyan
    Private _vertices As New List(Of PointF)()
    Private _closedPolyline As PolylineEntity = Nothing
    ''' <summary>
    ''' Every mouse move updates this value, whatever the phase. It is the rubber-band end, the text
    ''' preview position, and the text position when the user right-clicks during text placement.
    ''' </summary>
    Private _currentPt As PointF        ' punto corrente per la linea elastica
    ''' <summary>
    ''' ClosePolyline replaces this default with 14 screen pixels converted to world units. The
    ''' stored height therefore depends on the zoom at the moment the perimeter is closed.
    ''' </summary>
    Private _textWorldHeight As Double = 10.0   ' altezza testo in unità DWG

    ' ── Costruttore ─────────────────────────────────────────────────────────

    Public Sub New(ByVal canvas As DrawingCanvas)
        MyBase.New(canvas)
    End Sub

    ' ── Attivazione: mostra il dialogo ────────────────────────────────────

    Public Overrides Sub Activate()
        MyBase.Activate()

        ' The Using block disposes the dialog on both paths. On cancel, Finish ends the command
        ' with the phase still Dialog.
        Using dlg As New LocaleSetupDialog()
            If dlg.ShowDialog(_canvas) <> DialogResult.OK Then
                Finish()
                Return
            End If

            ' Trimming turns a name made only of spaces into an empty string, which the check
            ' below rejects. The trimmed name is also used later as the block name.
            _localeName = dlg.LocaleName.Trim()
            _localeColor = dlg.LocaleColor
        End Using

        If String.IsNullOrEmpty(_localeName) Then
            MessageBox.Show(Loc.T("DrawLocaleCommand_Msg_InvalidName"), Loc.T("DrawLocaleCommand_Caption_Rooms"),
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Finish()
            Return
        End If

        ' Only from here on do mouse clicks add vertices.
        _phase = Phase.Polyline
        SetPrompt(Loc.T("DrawLocaleCommand_Prompt_FirstPoint", _localeName))
    End Sub

    ' ── Input ─────────────────────────────────────────────────────────────

    Public Overrides Sub OnMouseDown(ByVal e As MouseEventArgs, ByVal worldPt As PointF)
        Select Case _phase

            Case Phase.Polyline
                If e.Button = MouseButtons.Left Then
                    ' Vertices are stored as given, with no duplicate check. Two clicks on the
                    ' same spot add two identical vertices.
                    _vertices.Add(worldPt)
                    _currentPt = worldPt
                    ' The prompt changes once, after the first vertex. Later clicks keep the same
                    ' prompt.
                    If _vertices.Count = 1 Then SetPrompt(Loc.T("DrawLocaleCommand_Prompt_NextPoint", _localeName))
                    _canvas.Invalidate()
                ElseIf e.Button = MouseButtons.Right Then
                    ' With fewer than two vertices, closing aborts the command instead of building
                    ' a polyline.
                    ClosePolyline()
                End If

            Case Phase.TextPlacement
                If e.Button = MouseButtons.Left Then
                    PlaceTextAndCreateBlock(worldPt)
                ElseIf e.Button = MouseButtons.Right Then
                    ' A right click places the text where the cursor last moved, so no extra left
                    ' click is needed.
                    PlaceTextAndCreateBlock(_currentPt)
                End If

        End Select
    End Sub

    Public Overrides Sub OnMouseMove(ByVal e As MouseEventArgs, ByVal worldPt As PointF)
        _currentPt = worldPt
        ' A repaint is only needed once at least one vertex exists, because the rubber band starts
        ' at the last vertex.
        If _phase = Phase.Polyline AndAlso _vertices.Count > 0 Then _canvas.Invalidate()
        If _phase = Phase.TextPlacement Then _canvas.Invalidate()
    End Sub

    Public Overrides Sub OnMouseUp(ByVal e As MouseEventArgs, ByVal worldPt As PointF)
        ' gestito in OnMouseDown
    End Sub

    Public Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        If e.KeyCode = Keys.Escape Then
            ' Before PlaceTextAndCreateBlock, this class adds nothing to the document apart from
            ' ensuring the layer. Escaping during text placement therefore leaves neither the
            ' polyline nor a block behind.
            Cancel()
            Return
        End If
        If _phase = Phase.Polyline Then
            ' These keys only close the perimeter. During text placement, every key except Escape
            ' is ignored.
            If e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.Space Then ClosePolyline()
        End If
    End Sub

    Public Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        If _phase = Phase.Polyline Then
            ' The letter is checked in KeyPress, so both upper and lower case close the polyline.
            If e.KeyChar = "C"c OrElse e.KeyChar = "c"c Then ClosePolyline()
        End If
    End Sub

    ' ── Logica ────────────────────────────────────────────────────────────

    Private Sub ClosePolyline()
        ' Zero or one vertex cannot form a perimeter, so the list is cleared and the command ends.
        ' Two vertices are accepted and give a closed two-point polyline.
        If _vertices.Count < 2 Then
            _vertices.Clear()
            Finish()
            Return
        End If

        Document.EnsureLayer(LocaliLayerName)
        ' The True argument marks the polyline as closed, so the first vertex does not need to be
        ' repeated at the end.
        _closedPolyline = New PolylineEntity(_vertices, True)
        _closedPolyline.Layer = LocaliLayerName
        _closedPolyline.EntityColor = _localeColor

        ' Calcola l'altezza del testo in unità DWG
        _textWorldHeight = _canvas.Viewport.ScreenLenToWorld(14.0)

        ' The polyline lives only in _closedPolyline until the block is created. DrawPreview
        ' paints it during this phase.
        _phase = Phase.TextPlacement
        SetPrompt(Loc.T("DrawLocaleCommand_Prompt_PlaceName", _localeName))
        _canvas.Invalidate()
    End Sub

    Private Sub PlaceTextAndCreateBlock(ByVal textPt As PointF)
        ' Crea il TextEntity al PUNTO INSERIMENTO TESTO (centrato al punto cliccato)
        Dim txt As New TextEntity(textPt, _localeName, _textWorldHeight)
        txt.Layer = LocaliLayerName
        txt.EntityColor = _localeColor
        txt.HorizontalAlignment = 1   ' Center
        txt.VerticalAlignment = 2     ' Middle

        ' Salva come BLOCCO: base point = primo vertice della polilinea (angolo della stanza).
        Dim blkName As String = _localeName
        ' Garantisci nome block univoco se si riusa lo stesso locale
        If Document.Blocks.ContainsKey(blkName) Then
            ' The search for a free name starts at suffix 2. For example, if "Cucina" and
            ' "Cucina_2" already exist, the loop stops at 3 and the block is named "Cucina_3".
            Dim suffix As Integer = 2
            While Document.Blocks.ContainsKey(blkName & "_" & suffix)
                suffix += 1
            End While
            blkName = blkName & "_" & suffix
        End If

        ' The same point serves as the definition's base point and as the reference's insertion
        ' point.
        Dim basePoint As PointF = _vertices(0)   ' primo vertice della polilinea
        Dim blkDef As New BlockDefinition(blkName) With {.BasePoint = basePoint}
        blkDef.AddEntity(_closedPolyline)
        blkDef.AddEntity(txt)
        Document.AddBlock(blkDef)

        ' Inserisce il riferimento nel disegno nel primo vertice.
        Dim br As New BlockReference(blkName, basePoint) With {.Definition = blkDef, .Layer = LocaliLayerName}
        Document.AddEntity(br)
        _canvas.Invalidate()
        ' The command ends after one room, so each room is a new command run.
        Finish()
    End Sub

    ' ── Anteprima ─────────────────────────────────────────────────────────

    Public Overrides Sub DrawPreview(ByVal g As Graphics, ByVal vp As Viewport)
        Select Case _phase

            Case Phase.Polyline
                ' No preview is drawn before the first vertex, because the rubber band needs an
                ' anchor.
                If _vertices.Count = 0 Then Return
                Using pen As New Pen(_localeColor, 1.0F) With {.DashStyle = DashStyle.Dash}
                    ' The loop draws the fixed edges between consecutive vertices. With a single
                    ' vertex it runs zero times, from 0 to -1.
                    For i As Integer = 0 To _vertices.Count - 2
                        g.DrawLine(pen, vp.WorldToScreen(_vertices(i)), vp.WorldToScreen(_vertices(i + 1)))
                    Next
                    ' The rubber-band edge runs from the last vertex to the cursor.
                    g.DrawLine(pen, vp.WorldToScreen(_vertices(_vertices.Count - 1)), vp.WorldToScreen(_currentPt))
                    If _vertices.Count >= 2 Then
                        ' From two vertices on, a semi-transparent dotted line (alpha 120) shows
                        ' the closing edge from the cursor back to the first vertex.
                        Using cp As New Pen(Color.FromArgb(120, _localeColor.R, _localeColor.G, _localeColor.B), 1.0F) With {.DashStyle = DashStyle.Dot}
                            g.DrawLine(cp, vp.WorldToScreen(_currentPt), vp.WorldToScreen(_vertices(0)))
                        End Using
                    End If
                End Using

            Case Phase.TextPlacement
                ' The polyline is not in the document yet, so it is drawn here through its own
                ' Draw method.
                If _closedPolyline IsNot Nothing Then _closedPolyline.Draw(g, vp)
                DrawTextPreview(g, vp, _currentPt, _localeName)

        End Select
    End Sub

    Private Sub DrawTextPreview(ByVal g As Graphics, ByVal vp As Viewport, ByVal worldPt As PointF, ByVal text As String)
        Dim p As PointF = vp.WorldToScreen(worldPt)
        Dim fontSizePx As Single = CSng(vp.WorldLenToScreen(_textWorldHeight))
        ' If the world height maps to under 4 pixels, the preview falls back to 14 px so it stays
        ' readable. The entity's height is unchanged, so the preview can differ from the final
        ' text.
        If fontSizePx < 4 Then fontSizePx = 14
        Using f As New Font("Arial", fontSizePx, FontStyle.Regular, GraphicsUnit.Pixel)
            ' Centra il testo sul punto di inserimento
            Dim sz As SizeF = g.MeasureString(text, f)
            ' The string is centred on the point. For example, a size of 80×20 at screen point
            ' (200,100) is drawn from (160,90).
            Dim drawX As Single = p.X - sz.Width / 2
            Dim drawY As Single = p.Y - sz.Height / 2
            ' Ombra del testo semi-trasparente
            Using bg As New SolidBrush(Color.FromArgb(160, 0, 0, 0))
                ' The dark shadow is drawn first, one pixel down and right, so the coloured text
                ' is painted on top of it.
                g.DrawString(text, f, bg, drawX + 1, drawY + 1)
            End Using
            Using br As New SolidBrush(_localeColor)
                g.DrawString(text, f, br, drawX, drawY)
            End Using
        End Using
    End Sub

End Class

''' <summary>
''' Form di setup: prima di iniziare a disegnare, raccoglie nome e colore del locale.
''' </summary>
Friend Class LocaleSetupDialog
    Inherits Form

    Private _txtName As TextBox
    Private _btnColor As Button
    ''' <summary>
    ''' The default matches the command's own default colour, so cyan is used if the picker is never
    ''' opened.
    ''' </summary>
    Private _selectedColor As Color = Color.Cyan

    Public ReadOnly Property LocaleName As String
        Get
            ' The text is returned untrimmed; the command trims it.
            Return _txtName.Text
        End Get
    End Property

    Public ReadOnly Property LocaleColor As Color
        Get
            Return _selectedColor
        End Get
    End Property

    Public Sub New()
        Text = Loc.T("DrawLocaleCommand_Dialog_Title")
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(265, 125)
        MaximizeBox = False
        MinimizeBox = False
        BackColor = Color.FromArgb(45, 45, 60)
        ForeColor = Color.White

        Dim lbl1 As New Label With {.Text = Loc.T("DrawLocaleCommand_Label_RoomName"), .Location = New Point(10, 20), .AutoSize = True, .ForeColor = Color.LightGray}
        _txtName = New TextBox With {.Location = New Point(105, 17), .Width = 148,
                                      .BackColor = Color.FromArgb(55, 55, 75), .ForeColor = Color.White,
                                      .BorderStyle = BorderStyle.FixedSingle}

        Dim lblColor As New Label With {.Text = Loc.T("DrawLocaleCommand_Label_PolylineColor"), .Location = New Point(10, 53), .AutoSize = True, .ForeColor = Color.LightGray}
        _btnColor = New Button With {.Location = New Point(105, 49), .Size = New Size(60, 22),
                                     .FlatStyle = FlatStyle.Flat, .BackColor = _selectedColor,
                                     .Text = "", .Cursor = Cursors.Hand}
        _btnColor.FlatAppearance.BorderColor = Color.Gray
        ' Clicking the colour swatch opens the colour picker.
        AddHandler _btnColor.Click, AddressOf OnPickColor

        Dim btnOk As New Button With {.Text = Loc.T("DrawLocaleCommand_Button_Insert"), .Location = New Point(105, 88), .Width = 80, .Height = 26,
                                       .DialogResult = DialogResult.OK,
                                       .FlatStyle = FlatStyle.Flat, .BackColor = Color.FromArgb(55, 85, 135),
                                       .ForeColor = Color.White, .Cursor = Cursors.Hand}
        Dim btnCancel As New Button With {.Text = Loc.T("Common_Cancel"), .Location = New Point(193, 88), .Width = 62, .Height = 26,
                                           .DialogResult = DialogResult.Cancel,
                                           .FlatStyle = FlatStyle.Flat, .BackColor = Color.FromArgb(65, 65, 80),
                                           .ForeColor = Color.White, .Cursor = Cursors.Hand}
        btnOk.FlatAppearance.BorderColor = Color.FromArgb(80, 120, 180)
        btnCancel.FlatAppearance.BorderColor = Color.FromArgb(80, 80, 100)

        ' Enter presses the OK button and Escape presses Cancel. The buttons' DialogResult values
        ' close the form without any validation here.
        AcceptButton = btnOk
        CancelButton = btnCancel
        Controls.AddRange(New Control() {lbl1, _txtName, lblColor, _btnColor, btnOk, btnCancel})
    End Sub

    Private Sub OnPickColor(ByVal sender As Object, ByVal e As EventArgs)
        Using dlg As New ColorDialog With {.Color = _selectedColor, .FullOpen = True}
            ' The colour changes only when the picker is confirmed. The button background is then
            ' set to show the current choice.
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                _selectedColor = dlg.Color
                _btnColor.BackColor = _selectedColor
            End If
        End Using
    End Sub

End Class

End Namespace
