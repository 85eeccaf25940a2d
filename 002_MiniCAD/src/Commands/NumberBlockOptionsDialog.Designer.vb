Namespace MiniCAD.Commands

    Partial Friend Class NumberBlockOptionsDialog
        Inherits System.Windows.Forms.Form

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then _previewFont?.Dispose()
            MyBase.Dispose(disposing)
        End Sub

        Private _txtPrefix As TextBox
        Private _txtSuffix As TextBox
        Private _nudNextNum As NumericUpDown
        Private _cmbPadWidth As ComboBox
        Private _cmbFont As ComboBox
        Private _nudHeight As NumericUpDown
        Private _chkBold As CheckBox
        Private _chkItalic As CheckBox
        Private _btnColor As Button
        Private _lblPreview As Label

    End Class

End Namespace
