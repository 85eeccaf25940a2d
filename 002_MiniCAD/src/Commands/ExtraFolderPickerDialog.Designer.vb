Namespace MiniCAD.Commands

    Partial Class ExtraFolderPickerDialog
        Inherits System.Windows.Forms.Form

        Private _cmbDestFolder As System.Windows.Forms.ComboBox

    End Class

End Namespace
