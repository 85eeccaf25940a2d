Namespace MiniCAD.Forms

    Partial Class ReportDesignerChoiceDialog
        Inherits Form

        Private _lst As ListBox
        Private _btnEditSelected As Button
    End Class
End Namespace
