' Nine object snap kinds, numbered implicitly from zero in declaration order.
Namespace MiniCAD.Drawing
Public Enum OsnapType
    EndPoint
    MidPoint
    Center
    Quadrant
    NodePoint
    Nearest
    Intersection
    Perpendicular
    Tangent
End Enum
End Namespace
