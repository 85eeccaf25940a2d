Namespace MiniCAD.Commands
    Partial Class IntestazioneOffertaDialog

        Private _txtRagioneSociale As TextBox
        Private _txtIndirizzo As TextBox
        Private _txtCAP As TextBox
        Private _txtLocalita As TextBox
        Private _txtProvincia As TextBox
        Private _txtNazione As TextBox
        Private _txtTel1 As TextBox
        Private _txtTel2 As TextBox
        Private _txtEmail As TextBox
        Private _txtPartitaIVA As TextBox
        Private _txtCodiceFiscale As TextBox
        Private _cmbListino As ComboBox
        Private _txtDescrizione As TextBox

    End Class
End Namespace
