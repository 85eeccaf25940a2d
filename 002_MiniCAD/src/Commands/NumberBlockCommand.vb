' Numbers block references interactively. On activation it loads the saved label options and
' raises the starting number above any number already stored in a block's Attributes(3). It then
' shows the options dialog and persists whatever the user accepts. After that a two-state click
' cycle runs: state 0 picks the smallest visible block under the cursor and writes the formatted
' label into its Attributes(3). State 1 previews the label at the mouse, and the next left click
' attaches a TextEntity to that block and advances the counter. Escape during state 1 blanks the
' attribute again before cancelling.
Imports MiniCAD.Drawing
Imports MiniCAD.Entities
Imports MiniCAD.Localization
Imports System.Drawing
Imports System.Windows.Forms

Namespace MiniCAD.Commands
    ''' <summary>
    ''' Places a labelled TEXT above a picked block reference and writes the same
    ''' text into the block's Attributes so the project/DXF report includes it.
    '''
    ''' Flow:
    '''   1. On activation, a modal dialog collects label template, starting
    '''      number and text options (color/font/height).
    '''   2. Click on a block → first click picks a target
    '''   3. Second click places the TEXT at the click point (interactive
    '''      preview while moving the mouse)
    '''   4. The label is written to block.Attributes(3) and the TEXT is added
    '''      to block.AttachedLabels
    '''   5. Auto-increment to the next number
    ''' </summary>
    Public Class NumberBlockCommand
        Inherits CommandBase

        ''' <summary>
        ''' A Nothing prefix is the "not yet loaded" marker checked by EnsureSettingsLoaded; the
        ''' other initial values here are overwritten on the first activation.
        ''' </summary>
        Private _prefix As String = Nothing
        Private _suffix As String = ""
        Private _labelColor As Color = Color.Yellow
        Private _fontName As String = "Arial"
        Private _bold As Boolean = False
        Private _italic As Boolean = False
        Private _textHeight As Double = 200.0
        Private _padWidth As Integer = 1

        ''' <summary>
        ''' Reads AppSettings only once per command instance; later activations reuse the values
        ''' last accepted in the dialog, which PersistSettings has also written back.
        ''' </summary>
        Private Sub EnsureSettingsLoaded()
            If _prefix IsNot Nothing Then Return
            _prefix = AppSettings.NumberBlockPrefix
            _suffix = AppSettings.NumberBlockSuffix
            _labelColor = Color.FromArgb(AppSettings.NumberBlockLabelColorArgb)
            _fontName = AppSettings.NumberBlockFontName
            _bold = AppSettings.NumberBlockBold
            _italic = AppSettings.NumberBlockItalic
            _textHeight = AppSettings.NumberBlockTextHeight
            _padWidth = AppSettings.NumberBlockPadWidth
        End Sub

        ''' <summary>
        ''' Writes all eight options back and saves them, so a new command instance starts from the
        ''' last accepted choices.
        ''' </summary>
        Private Sub PersistSettings()
            AppSettings.NumberBlockPrefix = _prefix
            AppSettings.NumberBlockSuffix = _suffix
            AppSettings.NumberBlockLabelColorArgb = _labelColor.ToArgb()
            AppSettings.NumberBlockFontName = _fontName
            AppSettings.NumberBlockBold = _bold
            AppSettings.NumberBlockItalic = _italic
            AppSettings.NumberBlockTextHeight = _textHeight
            AppSettings.NumberBlockPadWidth = _padWidth
            AppSettings.SaveNumberBlockSettings()
        End Sub

        ''' <summary>
        ''' _targetBlock is set only between the first and second click. _assignedNumber keeps the
        ''' number written into that block, so the preview and the placed text match even though
        ''' _nextNumber only advances after placement.
        ''' </summary>
        Private _targetBlock As BlockReference = Nothing
        Private _assignedNumber As Integer = 0
        Private _nextNumber As Integer = 1

        ''' <summary>
        ''' Last cursor position in world units, used by DrawPreview as the centre of the pending
        ''' label.
        ''' </summary>
        Private _currentPt As PointF

        ''' <summary>
        ''' 0 = waiting for a block to be picked; 1 = block picked, waiting for the click that
        ''' places the text.
        ''' </summary>
        Private _state As Integer = 0

        Public Sub New(canvas As DrawingCanvas)
            MyBase.New(canvas)
        End Sub

        Public Overrides Sub Activate()
            MyBase.Activate()
            EnsureSettingsLoaded()
            _state = 0
            _targetBlock = Nothing
            _assignedNumber = 0

            ' Keeps the offered number above every label already in the drawing. If blocks carry
            ' numbers up to 12, minStart is 13: a remembered 5 is raised to 13, while a remembered
            ' 20 is kept.
            Dim minStart As Integer = NextAvailableNumber()
            If _nextNumber < minStart Then _nextNumber = minStart

            Using dlg As New NumberBlockOptionsDialog(
                _nextNumber,
                _prefix,
                _suffix,
                _labelColor,
                _fontName,
                _bold,
                _italic,
                _textHeight,
                _padWidth)
                ' Any result other than OK cancels before any field is overwritten or persisted.
                If dlg.ShowDialog() <> DialogResult.OK Then
                    Cancel()
                    Return
                End If

                _prefix = dlg.Prefix
                _suffix = dlg.Suffix
                _labelColor = dlg.LabelColor
                _fontName = dlg.SelectedFontName
                _bold = dlg.IsBold
                _italic = dlg.IsItalic
                _textHeight = dlg.TextHeight
                ' The user's value replaces the computed minimum, so a lower number entered here
                ' is used as given.
                _nextNumber = dlg.NextNumber
                _padWidth = dlg.PadWidth
                PersistSettings()
            End Using

            SetPrompt(Loc.T("NumberBlockCommand_Prompt_ClickBlock", LabelFor(_nextNumber)))
        End Sub

        Public Overrides Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF)
            If e.Button <> MouseButtons.Left Then Return

            Select Case _state
                Case 0
                    ' Nothing means no visible block lies within the hit radius; the command stays
                    ' in state 0 and only the prompt changes.
                    Dim blk = FindBlockAt(worldPt)
                    If blk Is Nothing Then
                        SetPrompt(Loc.T("NumberBlockCommand_Prompt_NoBlockFound"))
                        Return
                    End If
                    _targetBlock = blk
                    _assignedNumber = _nextNumber
                    ' Grows a shorter Attributes array to exactly four entries, keeping the
                    ' existing values, so that index 3 can be written.
                    If _targetBlock.Attributes.Length < 4 Then
                        ReDim Preserve _targetBlock.Attributes(3)
                    End If
                    ' The label is stored on the first click; the TEXT entity is only created on
                    ' the second click.
                    _targetBlock.Attributes(3) = LabelFor(_assignedNumber)

                    _state = 1
                    _currentPt = worldPt
                    _canvas.InvalidateScene()
                    SetPrompt(Loc.T("NumberBlockCommand_Prompt_Assigned", LabelFor(_assignedNumber)))

                Case 1
                    ' Placed at the second click point and on the block's layer, using the font,
                    ' style and colour accepted in the dialog.
                    Dim lbl As New TextEntity(worldPt, LabelFor(_assignedNumber), _textHeight) With {
                        .HorizontalAlignment = 1,
                        .VerticalAlignment = 2,
                        .EntityColor = _labelColor,
                        .FontName = _fontName,
                        .Bold = _bold,
                        .Italic = _italic,
                        .Layer = _targetBlock.Layer
                    }
                    ' The text goes into the block's AttachedLabels rather than into
                    ' Document.Entities.
                    _targetBlock.AttachedLabels.Add(lbl)

                    _canvas.InvalidateScene()
                    ' The counter only advances here, so picking a block and then pressing Escape
                    ' does not use up a number.
                    _nextNumber += 1
                    _state = 0
                    _targetBlock = Nothing
                    SetPrompt(Loc.T("NumberBlockCommand_Prompt_ClickBlock", LabelFor(_nextNumber)))
            End Select
        End Sub

        ''' <summary>
        ''' The cursor is tracked only while a label is waiting to be placed.
        ''' </summary>
        Public Overrides Sub OnMouseMove(e As MouseEventArgs, worldPt As PointF)
            If _state = 1 Then
                _currentPt = worldPt
                _canvas.Invalidate()
            End If
        End Sub

        Public Overrides Sub OnMouseUp(e As MouseEventArgs, worldPt As PointF)
        End Sub

        Public Overrides Sub OnKeyDown(e As KeyEventArgs)
            ' In state 1, Escape undoes the first click by blanking Attributes(3); the array keeps
            ' its grown length. In state 0 there is nothing to undo.
            If e.KeyCode = Keys.Escape Then
                If _state = 1 Then
                    If _targetBlock IsNot Nothing AndAlso _targetBlock.Attributes.Length > 3 Then
                        _targetBlock.Attributes(3) = ""
                    End If
                    _canvas.InvalidateScene()
                End If
                Cancel()
            End If
        End Sub

        ''' <summary>
        ''' Draws the pending label centred on the cursor, plus a crosshair with 10-pixel arms, in
        ''' the chosen colour. A text height under 6 screen pixels is replaced by 14 pixels so the
        ''' preview stays legible when zoomed out.
        ''' </summary>
        Public Overrides Sub DrawPreview(g As Graphics, vp As Viewport)
            If _state <> 1 Then Return
            Dim spt = vp.WorldToScreen(_currentPt)
            Dim hPx = CSng(vp.WorldLenToScreen(_textHeight))
            If hPx < 6 Then hPx = 14
            ' FontStyle is a flag set, so Bold Or Italic combines both; CType(0, FontStyle) adds
            ' no flag when italic is off.
            Dim style = If(_bold, FontStyle.Bold, FontStyle.Regular) Or
                        If(_italic, FontStyle.Italic, CType(0, FontStyle))
            Using fnt = New Font(If(String.IsNullOrEmpty(_fontName), "Arial", _fontName),
                                 hPx, style, GraphicsUnit.Pixel)
                Dim txt = LabelFor(_assignedNumber)
                Dim sz = g.MeasureString(txt, fnt)
                Using br = New SolidBrush(_labelColor)
                    g.DrawString(txt, fnt, br,
                                 spt.X - sz.Width / 2.0F,
                                 spt.Y - sz.Height / 2.0F)
                End Using
            End Using
            Using pen = New Pen(_labelColor, 1)
                Dim cr = 10.0F
                g.DrawLine(pen, spt.X - cr, spt.Y, spt.X + cr, spt.Y)
                g.DrawLine(pen, spt.X, spt.Y - cr, spt.X, spt.Y + cr)
            End Using
        End Sub

        ''' <summary>
        ''' Resets the state only; Attributes(3) is blanked on the Escape path alone, not by Cancel
        ''' itself.
        ''' </summary>
        Public Overrides Sub Cancel()
            _state = 0
            _canvas.Invalidate()
            MyBase.Cancel()
        End Sub

        ''' <summary>
        ''' With prefix "R-", pad width 3, an empty suffix and n = 7, the result is "R-007". PadLeft
        ''' never truncates, so n = 1234 gives "R-1234".
        ''' </summary>
        Private Function LabelFor(n As Integer) As String
            Return _prefix & n.ToString().PadLeft(_padWidth, "0"c) & _suffix
        End Function

        ''' <summary>
        ''' Returns the highest number found in any block's Attributes(3) plus one. Blocks with four
        ''' or fewer attribute slots are skipped, and with no labelled blocks the result is 1.
        ''' </summary>
        Private Function NextAvailableNumber() As Integer
            Dim maxN As Integer = 0
            For Each ent In Document.Entities
                If TypeOf ent IsNot BlockReference Then Continue For
                Dim br = CType(ent, BlockReference)
                If br.Attributes.Length <= 3 Then Continue For
                Dim n = ExtractNumber(br.Attributes(3))
                If n > maxN Then maxN = n
            Next
            Return maxN + 1
        End Function

        ''' <summary>
        ''' Joins every digit regardless of where it appears: "R-012A" gives 12 and "A1-B2" gives
        ''' 12. An empty string, a string with no digits, or digits too large for Integer all give
        ''' 0.
        ''' </summary>
        Private Shared Function ExtractNumber(s As String) As Integer
            If String.IsNullOrEmpty(s) Then Return 0
            Dim digits As New System.Text.StringBuilder()
            For Each c In s
                If Char.IsDigit(c) Then digits.Append(c)
            Next
            Dim r As Integer
            If digits.Length > 0 AndAlso Integer.TryParse(digits.ToString(), r) Then
                Return r
            End If
            Return 0
        End Function

        ''' <summary>
        ''' The hit radius is 8 screen pixels converted to world units. Among hit blocks that are
        ''' visible and on visible layers, the one with the smallest bounding-box area wins, so a
        ''' small block overlapping a large one is preferred. A block without a bounding box counts
        ''' as area 0, and ties keep the first block found.
        ''' </summary>
        Private Function FindBlockAt(worldPt As PointF) As BlockReference
            Dim hitR = _canvas.Viewport.ScreenLenToWorld(8)
            Dim bestHit As BlockReference = Nothing
            Dim bestArea As Double = Double.MaxValue
            For Each ent In Document.Entities
                If TypeOf ent IsNot BlockReference Then Continue For
                If Not ent.IsVisible OrElse Not IsLayerVisible(ent.Layer) Then Continue For
                If ent.HitTest(worldPt, hitR) Then
                    Dim bb = ent.GetBoundingBox()
                    Dim area = If(bb.HasValue, CDbl(bb.Value.Width) * bb.Value.Height, 0)
                    If area < bestArea Then bestArea = area : bestHit = CType(ent, BlockReference)
                End If
            Next
            Return bestHit
        End Function

        ''' <summary>
        ''' A layer name missing from the layer table counts as visible.
        ''' </summary>
        Private Function IsLayerVisible(layerName As String) As Boolean
            Dim li As LayerInfo = Nothing
            If Document.Layers.TryGetValue(layerName, li) Then Return li.IsVisible
            Return True
        End Function
    End Class

End Namespace
