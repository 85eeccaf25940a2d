Namespace MiniCAD.Forms

    Partial Class PrintSetupForm

        ' Controlli
        Private _rbTutto As RadioButton
        Private _rbArea As RadioButton
        Private _rbCartiglio As RadioButton
        Private _cboScala As ComboBox
        Private _chkFit As CheckBox
        Private _cboPrinter As ComboBox
        Private _chkFilterLarge As CheckBox
        Private _cboPaperSize As ComboBox
        Private _rbVerticale As RadioButton
        Private _rbOrizzontale As RadioButton
        Private _btnOk As Button
        Private _btnCancel As Button

    End Class

End Namespace
