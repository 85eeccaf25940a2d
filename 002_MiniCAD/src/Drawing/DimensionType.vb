' Four dimension kinds, numbered implicitly from zero in declaration order.
Namespace MiniCAD.Drawing
Public Enum DimensionType
    Allineata
    Lineare
    Angolare
    Diametro
End Enum
End Namespace
