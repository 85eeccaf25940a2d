Imports MiniCAD.Drawing

Namespace MiniCAD.Forms

    Partial Class EditBloccoForm
        Inherits System.Windows.Forms.Form

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then _toolTip.Dispose()
            MyBase.Dispose(disposing)
        End Sub

        Private _editCanvas As BlockEditCanvas
        Private _lblCoords As ToolStripStatusLabel
        Private _lblPrompt As ToolStripStatusLabel
        Private _lblZoom As ToolStripStatusLabel
        Private _lblSel As ToolStripStatusLabel
        ' Tooltip esplicito con delay ridotto (senza di questo WinForms attende più a lungo).
        Private ReadOnly _toolTip As New ToolTip With {
            .AutoPopDelay = 5000, .InitialDelay = 500, .ReshowDelay = 200
        }

    End Class

End Namespace
