Namespace MiniCAD.Commands

    Partial Class NewArticoloFieldsDialog
        Inherits System.Windows.Forms.Form

        Private _txtModel As System.Windows.Forms.TextBox
        Private _txtDescr As System.Windows.Forms.TextBox
        Private _txtLarg As System.Windows.Forms.TextBox
        Private _txtAlt As System.Windows.Forms.TextBox
        Private _txtProf As System.Windows.Forms.TextBox
        Private _cmbListino As System.Windows.Forms.ComboBox
        Private _btnOk As System.Windows.Forms.Button

    End Class

End Namespace
