Namespace MiniCAD.Commands
Partial Class WindowParamsDialog
    Inherits System.Windows.Forms.Form

    Private _nudSill As System.Windows.Forms.NumericUpDown
    Private _nudWinH As System.Windows.Forms.NumericUpDown
    Private _nudWinW As System.Windows.Forms.NumericUpDown
End Class
End Namespace
