''' <summary>
''' Data holders for notices: a notice with its text, creation time, an all-customers flag or a list
''' of customer codes, and a read count; one read by a customer, machine and user; and a recipient
''' who has not read it yet.
''' </summary>
Public Class AvvisoRecord
    Public Property AvvisoId As Guid
    Public Property Messaggio As String = ""
    Public Property DataCreazione As DateTime
    Public Property TuttiIClienti As Boolean
    Public Property ClientiDestinatari As List(Of String) = New List(Of String)()
    Public Property NumeroLetture As Integer
End Class

Public Class AvvisoLetturaRecord
    Public Property CodiceCliente As String = ""
    Public Property RagioneSociale As String = ""
    Public Property MachineName As String = ""
    Public Property UserName As String = ""
    Public Property DataLettura As DateTime
End Class

Public Class AvvisoDestinatarioPendente
    Public Property CodiceCliente As String = ""
    Public Property RagioneSociale As String = ""
End Class
