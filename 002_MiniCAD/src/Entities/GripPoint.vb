' Holds one grip's position, kind and index as a value type, copied whole on each assignment.
Namespace MiniCAD.Entities
Public Structure GripPoint
    Public Position As PointF
    Public Kind As GripKind
    Public Index As Integer

    Public Sub New(position As PointF, kind As GripKind, index As Integer)
        Me.Position = position
        Me.Kind = kind
        Me.Index = index
    End Sub
End Structure
End Namespace
