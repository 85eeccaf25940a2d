' Collects an API key in a fixed-size modal dialog that starts with the current key filled in and
' masked. A checkbox can show the key in plain text. The OK and Cancel buttons close the dialog
' with their result, and the caller then reads the trimmed key from ApiKey. SqlInstanceInfo is a
' separate holder for three strings that describe a server instance.
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Threading.Thread
Imports MiniCAD.Localization
Namespace MiniCAD.Forms
Friend Class ApiKeyDialog : Inherits Form

    Private _txtKey As TextBox
    Public ReadOnly Property ApiKey As String
        Get
            ' The text is trimmed each time the property is read, so surrounding spaces are
            ' dropped and input made only of spaces comes back as an empty string.
            Return _txtKey.Text.Trim()
        End Get
    End Property

    Public Sub New(currentKey As String)
        Me.Text = Loc.T("ApiKeyDialog_Title")
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        BackColor = Color.FromArgb(40, 40, 55)
        ForeColor = Color.White
        ClientSize = New Size(420, 118)

        Dim lbl As New Label() With {
            .Text = Loc.T("ApiKeyDialog_Label"),
            .Location = New Point(12, 12),
            .AutoSize = True,
            .ForeColor = Color.LightGray
        }
        Me.Controls.Add(lbl)

        _txtKey = New TextBox() With {
            .Location = New Point(12, 34),
            .Width = 396,
            .Text = currentKey,
            .UseSystemPasswordChar = True,
            .BackColor = Color.FromArgb(55, 55, 72),
            .ForeColor = Color.White,
            .BorderStyle = BorderStyle.FixedSingle
        }
        Me.Controls.Add(_txtKey)

        Dim chk As New CheckBox() With {
            .Text = Loc.T("ApiKeyDialog_ShowCheckbox"),
            .Location = New Point(12, 62),
            .AutoSize = True,
            .ForeColor = Color.LightGray
        }
        ' Ticking the box turns masking off and unticking turns it back on, so the text always
        ' matches the checkbox state.
        AddHandler chk.CheckedChanged, Sub(s, e) _txtKey.UseSystemPasswordChar = Not chk.Checked
        Me.Controls.Add(chk)

        ' Setting DialogResult on a button makes a click close the modal dialog with that result,
        ' so no click handler is needed.
        Dim btnOK As New Button() With {
            .Text = Loc.T("Common_OK"),
            .Location = New Point(238, 84), .Width = 80, .Height = 26,
            .DialogResult = DialogResult.OK,
            .BackColor = Color.FromArgb(55, 90, 145), .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat
        }
        Dim btnCancel As New Button() With {
            .Text = Loc.T("Common_Cancel"),
            .Location = New Point(328, 84), .Width = 80, .Height = 26,
            .DialogResult = DialogResult.Cancel,
            .BackColor = Color.FromArgb(55, 55, 70), .ForeColor = Color.LightGray,
            .FlatStyle = FlatStyle.Flat
        }
        ' Enter acts as OK and Escape acts as Cancel.
        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel
        Me.Controls.AddRange(New Control() {btnOK, btnCancel})
    End Sub

End Class

Friend Class SqlInstanceInfo
    ''' <summary>
    ''' Each property starts as an empty string, so it is never Nothing unless a caller assigns
    ''' Nothing.
    ''' </summary>
    Public Property ServerName As String = ""
    Public Property InstanceName As String = ""
    Public Property Version As String = ""
End Class

End Namespace
