' Unit choices with fixed explicit values; the numbering skips integers, so casts must match.
Namespace MiniCAD.Drawing
Public Enum DrawingUnits
    Unitless = 0
    Inches = 1
    Feet = 2
    Millimeters = 4
    Centimeters = 5
    Meters = 6
    Kilometers = 7
    Microns = 13
    Decimeters = 14
End Enum
End Namespace
