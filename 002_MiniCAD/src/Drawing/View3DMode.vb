' Ten 3D view orientations, numbered implicitly from zero in declaration order.
Namespace MiniCAD.Drawing
Public Enum View3DMode
    Isometric
    Top
    Front
    Side
    IsoNW
    IsoSW
    IsoSE
    Bottom
    Left
    Back
End Enum
End Namespace
