' Modal summary of a sync result: it shows the block references to be removed as read-only text
' and the pending additions as a checked list, then reports which additions the user kept. The
' constructor builds the layout from the top down with a running yPos. Each section appears only
' when its list is non-empty, and the final yPos sets the dialog height. SelectedToAdd maps
' checked rows back to additions by position, so the list rows and _toAddItems must stay in the
' same order.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Text
Imports System.Windows.Forms
Imports MiniCAD.Entities
Imports MiniCAD.Localization

Namespace MiniCAD.Commands
''' <summary>Modal confirmation dialog shown at the end of an AS/Offerte sync.</summary>
Friend Class SyncConfirmDialog

    ''' <summary>
    ''' Starts empty and is replaced by the constructor's toAdd list, so row i of the checked list
    ''' stands for item i here.
    ''' </summary>
    Private _toAddItems As New List(Of SyncOffertaCommand.PendingAddition)()

    ''' <summary>Returns the additions the user left checked when the dialog is accepted.</summary>
    Public ReadOnly Property SelectedToAdd() As List(Of SyncOffertaCommand.PendingAddition)
        Get
            Dim result As New List(Of SyncOffertaCommand.PendingAddition)()
            ' When the constructor built no checked list because there were no additions, the
            ' result is empty.
            If _toAddList Is Nothing Then Return result
            For i As Integer = 0 To _toAddList.Items.Count - 1
                If _toAddList.GetItemChecked(i) Then result.Add(_toAddItems(i))
            Next
            Return result
        End Get
    End Property

    Public Sub New(offerName As String, toRemove As List(Of BlockReference), toAdd As List(Of SyncOffertaCommand.PendingAddition))
        Text = Loc.T("SyncOffertaCommand_Title")
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        BackColor = Color.FromArgb(40, 40, 55)
        ForeColor = Color.White

        ' Running top edge for the next control; each section advances it by its height plus a
        ' gap. With the header alone, the buttons sit at 36 and the client height is 78. With both
        ' sections, the buttons sit at 410 and the height is 452.
        Dim yPos As Integer = 10

        Dim lblHeader As New Label()
        lblHeader.Text = Loc.T("SyncOffertaCommand_ConfirmDialog_Header", offerName)
        lblHeader.Location = New Point(12, yPos)
        lblHeader.AutoSize = True
        lblHeader.ForeColor = Color.LightGray
        Controls.Add(lblHeader)
        yPos += 26

        If toRemove.Count > 0 Then
            Dim lblRm As New Label()
            lblRm.Text = Loc.T("SyncOffertaCommand_ConfirmDialog_ToRemoveLabel", toRemove.Count)
            lblRm.Location = New Point(12, yPos)
            lblRm.AutoSize = True
            lblRm.ForeColor = Color.LightGray
            Controls.Add(lblRm)
            yPos += 20

            Dim txtRm As New TextBox()
            txtRm.Location = New Point(12, yPos)
            txtRm.Size = New Size(436, 90)
            txtRm.Multiline = True
            txtRm.ReadOnly = True
            txtRm.ScrollBars = ScrollBars.Vertical
            txtRm.BackColor = Color.FromArgb(45, 45, 60)
            txtRm.ForeColor = Color.White
            txtRm.BorderStyle = BorderStyle.FixedSingle
            txtRm.Font = New Font("Consolas", 9.0F)
            Dim sb As New StringBuilder()
            For Each br In toRemove
                ' Attribute 3 fills the bracketed field and attribute 4 the parenthesised one. A
                ' missing or shorter array gives empty text, so four attributes give a bracketed
                ' value and empty parentheses.
                Dim sigla As String = If(br.Attributes IsNot Nothing AndAlso br.Attributes.Length > 3, br.Attributes(3), "")
                Dim locale As String = If(br.Attributes IsNot Nothing AndAlso br.Attributes.Length > 4, br.Attributes(4), "")
                sb.AppendLine(String.Format("− [{0}] {1}  ({2})", sigla, br.BlockName, locale))
            Next
            txtRm.Text = sb.ToString()
            Controls.Add(txtRm)
            yPos += 104
        End If

        If toAdd.Count > 0 Then
            Dim lblAdd As New Label()
            lblAdd.Text = Loc.T("SyncOffertaCommand_ConfirmDialog_ToAddLabel", toAdd.Count)
            lblAdd.Location = New Point(12, yPos)
            lblAdd.Size = New Size(436, 32)
            lblAdd.ForeColor = Color.LightGray
            Controls.Add(lblAdd)
            yPos += 34

            ' Using the same list instance that fills the rows keeps row indexes aligned with
            ' SelectedToAdd.
            _toAddItems = toAdd
            _toAddList = New CheckedListBox()
            _toAddList.Location = New Point(12, yPos)
            _toAddList.Size = New Size(436, 170)
            _toAddList.BackColor = Color.FromArgb(45, 45, 60)
            _toAddList.ForeColor = Color.White
            _toAddList.BorderStyle = BorderStyle.FixedSingle
            _toAddList.CheckOnClick = True
            _toAddList.Font = New Font("Consolas", 9.0F)
            For Each a In toAdd
                ' An addition without a Label shows a localized placeholder instead of empty
                ' brackets.
                Dim sigla As String = If(String.IsNullOrEmpty(a.Label), Loc.T("SyncOffertaCommand_ConfirmDialog_NewPosition"), a.Label)
                ' Every addition starts checked, so accepting without changes applies them all.
                _toAddList.Items.Add(String.Format("[{0}] {1}  ({2})", sigla, a.Modello, a.Locale), True)
            Next
            Controls.Add(_toAddList)
            yPos += 176

            Dim btnAll As New Button()
            btnAll.Text = Loc.T("SyncOffertaCommand_ConfirmDialog_SelectAll")
            btnAll.Location = New Point(12, yPos)
            btnAll.Width = 110
            btnAll.Height = 26
            btnAll.FlatStyle = FlatStyle.Flat
            btnAll.BackColor = Color.FromArgb(55, 55, 70)
            btnAll.ForeColor = Color.LightGray
            AddHandler btnAll.Click, Sub(s2, e2) SetAllChecked(True)

            Dim btnNone As New Button()
            btnNone.Text = Loc.T("SyncOffertaCommand_ConfirmDialog_DeselectAll")
            btnNone.Location = New Point(128, yPos)
            btnNone.Width = 120
            btnNone.Height = 26
            btnNone.FlatStyle = FlatStyle.Flat
            btnNone.BackColor = Color.FromArgb(55, 55, 70)
            btnNone.ForeColor = Color.LightGray
            AddHandler btnNone.Click, Sub(s2, e2) SetAllChecked(False)

            Controls.AddRange(New Control() {btnAll, btnNone})
            yPos += 40
        End If

        Dim btnOk As New Button()
        btnOk.Text = Loc.T("SyncOffertaCommand_ConfirmDialog_Apply")
        ' OK and Cancel are right-aligned: 360 + 88 = 448, which matches the 12 + 436 right edge
        ' of the lists.
        btnOk.Location = New Point(268, yPos)
        btnOk.Width = 88
        btnOk.Height = 30
        btnOk.DialogResult = DialogResult.OK
        btnOk.FlatStyle = FlatStyle.Flat
        btnOk.BackColor = Color.FromArgb(55, 90, 145)
        btnOk.ForeColor = Color.White

        Dim btnCancel As New Button()
        btnCancel.Text = Loc.T("Common_Cancel")
        btnCancel.Location = New Point(360, yPos)
        btnCancel.Width = 88
        btnCancel.Height = 30
        btnCancel.DialogResult = DialogResult.Cancel
        btnCancel.FlatStyle = FlatStyle.Flat
        btnCancel.BackColor = Color.FromArgb(55, 55, 70)
        btnCancel.ForeColor = Color.LightGray

        AcceptButton = btnOk
        CancelButton = btnCancel
        Controls.AddRange(New Control() {btnOk, btnCancel})
        yPos += 42
        ' Width 460 leaves a 12-pixel margin on each side of the 436-wide controls.
        ClientSize = New Size(460, yPos)
    End Sub

    ''' <summary>
    ''' Reached only through the select-all and deselect-all buttons, which exist only when the
    ''' checked list was built.
    ''' </summary>
    Private Sub SetAllChecked(checked As Boolean)
        For i As Integer = 0 To _toAddList.Items.Count - 1
            _toAddList.SetItemChecked(i, checked)
        Next
    End Sub
End Class
End Namespace
