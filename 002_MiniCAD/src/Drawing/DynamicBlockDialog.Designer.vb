Namespace MiniCAD.Drawing

Partial Friend Class DynamicBlockDialog
    Inherits System.Windows.Forms.Form

End Class

End Namespace
