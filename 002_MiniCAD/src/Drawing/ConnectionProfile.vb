' Holds one named connection setting: a connection string, an API-mode flag and an API base URL,
' with strings starting empty rather than Nothing.
Namespace MiniCAD.Drawing
Public Class ConnectionProfile
    Public Property Name As String = ""
    Public Property ConnectionString As String = ""
    Public Property IsApiMode As Boolean = False
    Public Property ApiBaseUrl As String = ""
End Class
End Namespace
