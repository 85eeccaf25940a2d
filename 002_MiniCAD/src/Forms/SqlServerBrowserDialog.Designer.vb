Namespace MiniCAD.Forms
    Partial Class SqlServerBrowserDialog
        Inherits Form

        ' ─── Controls ───────────────────────────────────────────────────────────
        Private ReadOnly _lvServers As ListView
        Private ReadOnly _txtStartIp As TextBox
        Private ReadOnly _numCount As NumericUpDown
        Private ReadOnly _numPort As NumericUpDown
        Private ReadOnly _btnBroadcast As Button
        Private ReadOnly _btnScanRange As Button
        Private ReadOnly _lblScanStatus As Label

        Private ReadOnly _txtServerInstance As TextBox
        Private ReadOnly _rbWindows As RadioButton
        Private ReadOnly _rbSql As RadioButton
        Private ReadOnly _txtUser As TextBox
        Private ReadOnly _txtPassword As TextBox
        Private ReadOnly _txtDatabase As TextBox
        Private ReadOnly _btnTest As Button
        Private ReadOnly _lblTestResult As Label

    End Class
End Namespace
