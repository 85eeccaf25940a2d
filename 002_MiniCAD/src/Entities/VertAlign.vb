Namespace MiniCAD.Entities
''' <summary>
''' Values of TextEntity.VerticalAlignment; Baseline is 0, the value of an unset alignment.
''' </summary>
Public Enum VertAlign
    Baseline
    Top
    Middle
    Bottom
End Enum
End Namespace
