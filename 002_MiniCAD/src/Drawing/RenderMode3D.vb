' Three 3D render modes, numbered implicitly from zero in declaration order.
Namespace MiniCAD.Drawing
Public Enum RenderMode3D
    Wireframe
    HiddenLine
    Rendered
End Enum
End Namespace
