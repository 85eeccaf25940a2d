' Three wall reference line choices with explicit values zero to two.
Namespace MiniCAD.Commands
Public Enum WallReferenceLine
    Centerline = 0
    Interior = 1
    Exterior = 2
End Enum
End Namespace
