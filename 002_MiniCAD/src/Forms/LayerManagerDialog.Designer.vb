Namespace MiniCAD.Forms
    Partial Class LayerManagerDialog
        Inherits System.Windows.Forms.Form

        Private _grid As System.Windows.Forms.DataGridView

    End Class

End Namespace
