Namespace MiniCAD.Forms

    Partial Class DwgFileBrowserForm
        Inherits Form

        Private _tree As TreeView
        Private _list As ListView
        Private _lblInfo As Label
        Private _btnOk As Button
        Private _btnCancel As Button
    End Class
End Namespace
