' Carries one face's screen points, per-vertex depths, depth, colours, gradient and per-edge skip
' flags.
Namespace MiniCAD.Drawing
Friend Structure FaceInfo
    Public ScreenPts As PointF()
    Public VertexDepths As Double()
    Public Depth As Double
    Public FillColor As Color
    Public EdgeColor As Color
    Public DepthGradientPerPixel As Double
    Public EdgeSkip As Boolean()
End Structure
End Namespace
