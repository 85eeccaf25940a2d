' Immutable pair of a layer name and its visibility flag; both fields are ReadOnly, so the
' constructor sets them once.
Namespace MiniCAD.Drawing
Public Structure DefaultLayerDef
    Public ReadOnly Name As String
    Public ReadOnly Visible As Boolean

    Public Sub New(name As String, visible As Boolean)
        Me.Name = name
        Me.Visible = visible
    End Sub
End Structure
End Namespace
