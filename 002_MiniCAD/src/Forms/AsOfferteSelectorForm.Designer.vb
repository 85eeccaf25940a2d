Namespace MiniCAD.Forms
Partial Class AsOfferteSelectorForm
    Inherits Form

    Private _tree           As TreeView
    Private _listArticoli   As ListView
    Private _picPreview     As PictureBox
    Private _lblDesc        As Label
    Private _lblPath        As Label
    Private _btnOk          As Button
    Private _btnCancel      As Button
    Private _txtSearch      As TextBox
    Private _lblSearchResult As Label
    Private _menu           As MenuStrip

    Private _lblDimensioni  As Label
    Private _lblKwatt       As Label
    Private _lblKcal        As Label
    Private _lblPeso        As Label

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then ClearPreview()
        MyBase.Dispose(disposing)
    End Sub

End Class
End Namespace
