' Holds one layer's name and display state. The constructor sets only the name, leaving the white,
' CONTINUOUS, visible, unlocked and unfrozen defaults.
Imports System.Drawing

Namespace MiniCAD.Drawing
Public Class LayerInfo
    Public Property Name As String = "0"
    Public Property Color As Color = Color.White
    Public Property LineType As String = "CONTINUOUS"
    Public Property IsVisible As Boolean = True
    Public Property IsLocked As Boolean = False
    Public Property IsFrozen As Boolean = False

    Public Sub New(name As String)
        Me.Name = name
    End Sub
End Class
End Namespace
