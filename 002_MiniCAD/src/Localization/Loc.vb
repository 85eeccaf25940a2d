' Looks up UI strings by key in the MiniCAD.Strings resources. A missing key comes back in square
' brackets, and the second overload formats the result with arguments.
Imports System.Resources

Namespace MiniCAD.Localization
Public Module Loc
    Private ReadOnly _rm As New ResourceManager("MiniCAD.Strings", GetType(Loc).Assembly)
    Public Function T(key As String) As String
        Return If(_rm.GetString(key), "[" & key & "]") : End Function
    Public Function T(key As String, ParamArray args() As Object) As String
        Return String.Format(T(key), args) : End Function
End Module
End Namespace
