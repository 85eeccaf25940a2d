' Defines two symbol kinds, Line and Rectangle, with implicit values 0 and 1.
Option Strict Off
Option Explicit On

Namespace MiniCAD.Forms

Enum FavSymbolKind
    Line
    Rectangle
End Enum

End Namespace
