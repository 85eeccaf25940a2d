''' <summary>
''' Holds SMTP and sender settings, defaulting to port 587, SSL on and empty strings; the password
''' appears only as the HasPassword flag.
''' </summary>
Public Class MailServerSettings

    Public Property SmtpHost As String = ""
    Public Property SmtpPort As Integer = 587
    Public Property SmtpEnableSsl As Boolean = True
    Public Property SmtpUser As String = ""
    Public Property MailFrom As String = ""
    Public Property MailFromName As String = ""
    Public Property PublicBaseUrl As String = ""
    Public Property HasPassword As Boolean

End Class
