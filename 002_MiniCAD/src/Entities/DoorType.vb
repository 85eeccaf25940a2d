' Two door kinds: single or double leaf, numbered from zero.
Namespace MiniCAD.Entities
Public Enum DoorType
    SingleLeaf
    DoubleLeaf
End Enum
End Namespace
