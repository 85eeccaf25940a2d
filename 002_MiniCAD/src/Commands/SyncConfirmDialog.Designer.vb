Imports System.Windows.Forms

Namespace MiniCAD.Commands
Partial Class SyncConfirmDialog
    Inherits Form

    Private _toAddList As CheckedListBox = Nothing
End Class
End Namespace
