Namespace MiniCAD.Commands
    Partial Class CreaOffertaDialog

        Private _tree As TreeView
        Private _txtName As TextBox
        Private _btnOk As Button

    End Class
End Namespace
