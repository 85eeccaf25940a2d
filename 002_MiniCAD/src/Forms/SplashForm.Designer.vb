Namespace MiniCAD.Forms
Partial Friend Class SplashForm
    Inherits Form

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso _img IsNot Nothing Then
            _img.Dispose()
            _img = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
End Namespace
