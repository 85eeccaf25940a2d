Imports System.Windows.Forms

Namespace MiniCAD.Commands
Partial Class TextInputDialog
    Inherits Form

    Private _txtText As TextBox
    Private _numHeight As NumericUpDown
    Private _cmbFont As ComboBox
    Private _chkBold As CheckBox
    Private _chkItalic As CheckBox
    Private _btnColor As Button
    Private _cmbLayer As ComboBox

End Class
End Namespace
