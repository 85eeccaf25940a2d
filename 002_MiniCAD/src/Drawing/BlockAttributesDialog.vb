' Two modal dialogs for a block reference. The first builds five label-and-textbox rows stacked by
' a running y offset and copies the edited texts into the block's Attributes only when it closes
' with OK. The second is read-only: it lists nine labelled values taken from the block, in two
' columns, and has a single Close button. Both dialogs lay out their rows first and then size the
' client area from the final y.
Imports System.Windows.Forms
Imports System.Drawing
Imports MiniCAD.Entities

Namespace MiniCAD.Drawing
Friend Class BlockAttributesDialog
    Inherits Form

    ''' <summary>
    ''' The block whose Attributes entries 0 to 4 are overwritten when this dialog closes with OK.
    ''' </summary>
    Private ReadOnly _block As BlockReference
    ''' <summary>
    ''' Five text boxes, indexes 0 to 4; box i shows and edits block.Attributes(i).
    ''' </summary>
    Private ReadOnly _fields(4) As TextBox

    ''' <summary>
    ''' Shared, so these texts are looked up once, when the class is first used, and not again for
    ''' each dialog.
    ''' </summary>
    Private Shared ReadOnly _labels() As String = {
        Localization.Loc.T("BlockAttributesDialog_Label_Attribute1"),
        Localization.Loc.T("BlockAttributesDialog_Label_Attribute2"),
        Localization.Loc.T("BlockAttributesDialog_Label_Attribute3"),
        Localization.Loc.T("BlockAttributesDialog_Label_Attribute4"),
        Localization.Loc.T("BlockAttributesDialog_Label_Attribute5")}

    Public Sub New(block As BlockReference)
        _block = block
        Text = Localization.Loc.T("BlockAttributesDialog_Title_Attributes", CObj(block.BlockName))
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(360, 240)
        MaximizeBox = False : MinimizeBox = False
        BackColor = Color.FromArgb(40, 40, 55)
        ForeColor = Color.White

        ' Each row is an 18 px label plus a 28 px text-box step, 46 px in all, so after five rows
        ' y = 10 + 5 × 46 = 240.
        Dim y As Integer = 10
        For i As Integer = 0 To 4
            Dim lbl As New Label With {.Text = _labels(i), .Location = New Point(12, y), .AutoSize = True, .ForeColor = Color.LightGray}
            Controls.Add(lbl)
            y += 18
            ' An attribute of Nothing is shown as an empty box; block.Attributes must have at
            ' least five entries.
            _fields(i) = New TextBox With {.Location = New Point(12, y), .Width = 332, .Text = If(block.Attributes(i), ""),
                                         .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.White, .BorderStyle = BorderStyle.FixedSingle}
            Controls.Add(_fields(i))
            y += 28
        Next

        ' Setting DialogResult on the buttons makes a click close the form with that result, which
        ' OnFormClosing then checks.
        Dim btnOk As New Button With {.Text = Localization.Loc.T("Common_OK"), .Location = New Point(168, y + 4), .Width = 80, .DialogResult = DialogResult.OK,
                                       .BackColor = Color.FromArgb(55, 90, 145), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        Dim btnCancel As New Button With {.Text = Localization.Loc.T("Common_Cancel"), .Location = New Point(260, y + 4), .Width = 88, .DialogResult = DialogResult.Cancel,
                                           .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.LightGray, .FlatStyle = FlatStyle.Flat}
        ' Enter acts as OK and Esc acts as Cancel.
        AcceptButton = btnOk : CancelButton = btnCancel
        Controls.AddRange(New Control() {btnOk, btnCancel})
        ' Replaces the provisional 360×240 size: with y = 240 the height becomes 280, which leaves
        ' room under the buttons at y + 4.
        ClientSize = New Size(360, y + 40)
    End Sub

    ''' <summary>
    ''' The write-back happens here, so only an OK close changes the block; Cancel, Esc or the
    ''' title-bar close leave it untouched. The copy runs before the base method raises FormClosing.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If DialogResult = DialogResult.OK Then
            For i As Integer = 0 To 4
                _block.Attributes(i) = _fields(i).Text
            Next
        End If
        MyBase.OnFormClosing(e)
    End Sub
End Class

''' <summary>
''' Shows the block's properties without editing anything; the values are formatted once, when the
''' dialog is built.
''' </summary>
Friend Class BlockPropertiesDialog
    Inherits Form

    Public Sub New(block As BlockReference)
        Text = Localization.Loc.T("BlockPropertiesDialog_Title", CObj(block.BlockName))
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False : MinimizeBox = False
        BackColor = Color.FromArgb(40, 40, 55)
        ForeColor = Color.White

        Dim props() As String = {
            Localization.Loc.T("BlockPropertiesDialog_Label_EntityType"),
            Localization.Loc.T("BlockPropertiesDialog_Label_BlockName"),
            Localization.Loc.T("BlockPropertiesDialog_Label_Handle"),
            Localization.Loc.T("BlockPropertiesDialog_Label_Layer"),
            Localization.Loc.T("BlockPropertiesDialog_Label_InsertionX"),
            Localization.Loc.T("BlockPropertiesDialog_Label_InsertionY"),
            Localization.Loc.T("BlockPropertiesDialog_Label_ScaleX"),
            Localization.Loc.T("BlockPropertiesDialog_Label_ScaleY"),
            Localization.Loc.T("BlockPropertiesDialog_Label_Rotation")}
        ' Must stay index-aligned with props and at least as long, because the loop runs over
        ' props.Length and reads vals(i). Numbers use the current culture, with two decimals for
        ' coordinates and rotation and four for scales.
        Dim vals() As String = {
            block.EntityType(), block.BlockName, block.Handle, block.Layer,
            block.InsertionPoint.X.ToString("F2"), block.InsertionPoint.Y.ToString("F2"),
            block.ScaleX.ToString("F4"), block.ScaleY.ToString("F4"),
            block.RotationDeg.ToString("F2") & "°"}

        ' Rows are 22 px apart: nine rows end at y = 208, the Close button sits at 214, and the
        ' client height becomes 252.
        Dim y As Integer = 10
        For i As Integer = 0 To props.Length - 1
            Controls.Add(New Label With {.Text = props(i), .Location = New Point(12, y + 2), .Width = 130, .ForeColor = Color.LightGray})
            Controls.Add(New Label With {.Text = vals(i), .Location = New Point(142, y + 2), .Width = 200, .ForeColor = Color.White})
            y += 22
        Next

        ' Close returns OK and is the AcceptButton, so Enter dismisses the dialog.
        Dim btnClose As New Button With {.Text = Localization.Loc.T("Common_Close"), .Location = New Point(262, y + 6), .Width = 80, .DialogResult = DialogResult.OK,
                                          .BackColor = Color.FromArgb(55, 65, 80), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        AcceptButton = btnClose
        Controls.Add(btnClose)
        ClientSize = New Size(354, y + 44)
    End Sub
End Class
End Namespace
