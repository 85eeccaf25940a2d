Namespace MiniCAD.Forms
Partial Friend Class UpdateNotifyForm
    Inherits Form

    Private _btnUpdate As Button
    Private _btnLater As Button
    Private _lblStatus As Label
    Private _progress As ProgressBar

End Class
End Namespace
