Namespace MiniCAD.Forms
Partial Class AIRenderingForm
    Inherits Form

    Private _lstImages As ListBox
    Private _txtPrompt As TextBox
    Private _btnAddImages As Button
    Private _btnRemoveImage As Button
    Private _btnGenera As Button
    Private _picResult As PictureBox
    Private _lblStatus As Label
    Private _btnSaveImage As Button
    Private _cboPreset As ComboBox
    Private _btnSavePreset As Button
    Private _btnDeletePreset As Button
    Private _cboSize As ComboBox

End Class
End Namespace
