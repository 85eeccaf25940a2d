' Two grip kinds, vertex or edge midpoint, numbered from zero.
Namespace MiniCAD.Entities
Public Enum GripKind
    Vertex
    EdgeMidpoint
End Enum
End Namespace
