Namespace MiniCAD.Forms

    Partial Class OffertaSourceChoiceDialog
        Inherits Form

    End Class
End Namespace
