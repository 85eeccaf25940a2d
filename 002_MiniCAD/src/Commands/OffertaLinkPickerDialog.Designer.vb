Imports System.Windows.Forms

Namespace MiniCAD.Commands
Partial Class OffertaLinkPickerDialog
    Inherits Form

    Private _tree As TreeView
    Private _btnOk As Button
End Class
End Namespace
