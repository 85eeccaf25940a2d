Namespace MiniCAD.Forms

    Partial Class CelSelectorForm

        Private _list As ListView
        Private _pic As PictureBox
        Private _lblName As Label
        Private _btnOk As Button
        Private _btnCancel As Button

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then ClearPreview()
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
