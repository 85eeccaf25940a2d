' Lets the user pick one of the document's named blocks and stamp references of it at clicked
' points. Activate opens the picker dialog. An empty list, a cancelled dialog or a name not found
' in the document ends the command; otherwise the chosen block, rotation and scales are stored and
' the state switches to placing. While placing, every left click adds a reference and the command
' keeps running, a right click cancels, and mouse moves feed the ghost drawn by DrawPreview. The
' dialog copies its control values into its properties only when it closes with OK.
Imports System.Drawing
Imports MiniCAD.Entities
Imports MiniCAD.Drawing
Imports MiniCAD.Localization
Namespace MiniCAD.Commands
''' <summary>
''' Insert Block Command
''' Places a block reference in the current drawing
''' </summary>
Public Class InsertBlockCommand : Inherits CommandBase

    ''' <summary>
    ''' State 1 is set only in ShowBlockPicker after a valid choice, and it gates both placement and
    ''' the preview.
    ''' </summary>
    Private _state As Integer = 0 ' 0=idle, 1=placing block
    Private _currentPt As PointF
    Private _selectedBlock As BlockDefinition = Nothing
    ''' <summary>
    ''' These defaults mean an unrotated, unit-scale insert; the dialog overwrites them before state
    ''' 1 is entered.
    ''' </summary>
    Private _rotation As Double = 0, _scaleX As Double = 1, _scaleY As Double = 1

    Public Sub New(ByVal canvas As DrawingCanvas)
        MyBase.New(canvas)
    End Sub

    Public Overrides Sub Activate()
        MyBase.Activate()
        ' The picker runs at activation, so the command is either placing or finished before any
        ' mouse input arrives.
        ShowBlockPicker()
    End Sub

    Private Sub ShowBlockPicker()
        Dim blockNames As New List(Of String)
        ' Dictionary keys, not BlockDefinition.Name, are listed, and the chosen key is looked up
        ' again in this same dictionary.
        For Each kvp As KeyValuePair(Of String, BlockDefinition) In Document.Blocks
            If Not kvp.Key.StartsWith("*") Then ' Skip internal blocks
                blockNames.Add(kvp.Key)
            End If
        Next

        ' With nothing to choose, the dialog is never shown and the command finishes right after
        ' the message.
        If blockNames.Count = 0 Then
            MessageBox.Show(Loc.T("InsertBlockCommand_Msg_NoBlocksAvailable"), Loc.T("InsertBlockCommand_Caption_InsertBlock"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            [Finish]()
            Return
        End If

        Using dlg As New InsertBlockDialog(blockNames)
            If dlg.ShowDialog(_canvas) = DialogResult.OK Then
                ' This recheck covers a BlockName that is not a key; the dialog leaves BlockName
                ' at its initial value when no list item is selected.
                If Document.Blocks.ContainsKey(dlg.BlockName) Then
                    _selectedBlock = Document.Blocks(dlg.BlockName)
                    _rotation = dlg.Rotation
                    _scaleX = dlg.ScaleX
                    _scaleY = dlg.ScaleY
                    _state = 1
                    SetPrompt(Loc.T("InsertBlockCommand_Prompt_SpecifyPoint", _selectedBlock.Name))
                Else
                    [Finish]()
                End If
            Else
                [Finish]()
            End If
        End Using
    End Sub

    Public Overrides Sub OnMouseDown(ByVal e As MouseEventArgs, ByVal worldPt As PointF)
        ' A left click places only in state 1, while a right click cancels in any state; state
        ' stays 1 after placing, so repeated clicks add several copies.
        If e.Button = MouseButtons.Left AndAlso _state = 1 Then
            ' Create block reference and add to document
            Dim blockRef As New BlockReference(_selectedBlock.Name, worldPt)
            ' Links the reference to the same BlockDefinition object the preview draws.
            blockRef.Definition = _selectedBlock
            blockRef.ScaleX = _scaleX
            blockRef.ScaleY = _scaleY
            blockRef.RotationDeg = _rotation
            ' Each reference takes the document's current layer as it is at the moment of that
            ' click.
            blockRef.Layer = Document.CurrentLayer
            Document.AddEntity(blockRef)
            _canvas.Invalidate()
            SetPrompt(Loc.T("InsertBlockCommand_Prompt_SpecifyPointContinue", _selectedBlock.Name))
        ElseIf e.Button = MouseButtons.Right Then
            Cancel()
        End If
    End Sub

    Public Overrides Sub OnMouseMove(ByVal e As MouseEventArgs, ByVal worldPt As PointF)
        ' The point is recorded even when idle, so the preview starts at the last known cursor
        ' position.
        _currentPt = worldPt
        If _state = 1 Then _canvas.Invalidate()
    End Sub

    Public Overrides Sub OnMouseUp(ByVal e As MouseEventArgs, ByVal worldPt As PointF)
    End Sub

    Public Overrides Sub DrawPreview(ByVal g As Graphics, ByVal vp As Viewport)
        If _state = 1 AndAlso _selectedBlock IsNot Nothing Then
            ' The definition is drawn at the cursor with the dialog's scale and rotation; the
            ' trailing arguments are fixed for the preview.
            _selectedBlock.Draw(g, vp, _currentPt, _scaleX, _scaleY, _rotation, False, 0.0, False, False)
        End If
    End Sub
End Class

''' <summary>
''' Modal form listing block names with rotation and scale inputs; the caller reads the results from
''' its properties after ShowDialog returns.
''' </summary>
Friend Class InsertBlockDialog : Inherits Form
    Private _lstBlocks As ListBox
    Private _numRot As NumericUpDown
    Private _numSX As NumericUpDown
    Private _numSY As NumericUpDown

    Public Property BlockName As String = ""
    Public Property Rotation As Double = 0
    Public Property ScaleX As Double = 1
    Public Property ScaleY As Double = 1

    Public Sub New(ByVal blocks As List(Of String))
        Text = Loc.T("InsertBlockCommand_Caption_InsertBlock") : FormBorderStyle = FormBorderStyle.FixedDialog : StartPosition = FormStartPosition.CenterParent : ClientSize = New Size(320, 280) : MaximizeBox = False : MinimizeBox = False

        Dim lbl As New Label With {.Text = Loc.T("InsertBlockCommand_Label_SelectBlock"), .Location = New Point(10, 10), .AutoSize = True} : _lstBlocks = New ListBox With {.Location = New Point(10, 30), .Size = New Size(290, 100)}
        ' Preselecting the first item lets OK succeed without a click in the list.
        _lstBlocks.Items.AddRange(blocks.ToArray()) : If blocks.Count > 0 Then _lstBlocks.SelectedIndex = 0
        ' Rotation is limited to -360..360 degrees with one decimal place.
        Dim lbl1 As New Label With {.Text = Loc.T("InsertBlockCommand_Label_Rotation"), .Location = New Point(10, 145), .AutoSize = True} : _numRot = New NumericUpDown With {.Location = New Point(130, 142), .Width = 80, .Minimum = -360, .Maximum = 360, .DecimalPlaces = 1, .Value = 0}
        ' A minimum of 0.001 keeps both scales positive and non-zero; the maximum is 10000.
        Dim lbl2 As New Label With {.Text = Loc.T("InsertBlockCommand_Label_ScaleX"), .Location = New Point(10, 180), .AutoSize = True} : _numSX = New NumericUpDown With {.Location = New Point(130, 177), .Width = 80, .Minimum = 0.001D, .Maximum = 10000, .DecimalPlaces = 3, .Value = 1, .Increment = 0.1D}
        Dim lbl3 As New Label With {.Text = Loc.T("InsertBlockCommand_Label_ScaleY"), .Location = New Point(10, 215), .AutoSize = True} : _numSY = New NumericUpDown With {.Location = New Point(130, 212), .Width = 80, .Minimum = 0.001D, .Maximum = 10000, .DecimalPlaces = 3, .Value = 1, .Increment = 0.1D}

        ' Each button's DialogResult closes the form with that result, which OnFormClosing then
        ' inspects.
        Dim btnOK As New Button With {.Text = Loc.T("Common_OK"), .Location = New Point(130, 245), .DialogResult = DialogResult.OK} : Dim btnCancel As New Button With {.Text = Loc.T("Common_Cancel"), .Location = New Point(220, 245), .DialogResult = DialogResult.Cancel}
        AcceptButton = btnOK : CancelButton = btnCancel : Controls.AddRange(New Control() {lbl, _lstBlocks, lbl1, _numRot, lbl2, _numSX, lbl3, _numSY, btnOK, btnCancel})
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ' Values are copied only on OK, so a cancelled dialog keeps the property defaults; Decimal
        ' control values are converted to Double.
        If DialogResult = DialogResult.OK Then
            If _lstBlocks.SelectedItem IsNot Nothing Then BlockName = _lstBlocks.SelectedItem.ToString()
            Rotation = CDbl(_numRot.Value) : ScaleX = CDbl(_numSX.Value) : ScaleY = CDbl(_numSY.Value)
        End If
        MyBase.OnFormClosing(e)
    End Sub
End Class
End Namespace
