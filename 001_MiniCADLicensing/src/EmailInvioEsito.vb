''' <summary>
''' Holds a send outcome as a Boolean flag and an error text that starts empty rather than Nothing.
''' </summary>
Public Class EmailInvioEsito
    Public Property Inviata As Boolean
    Public Property Errore As String = ""
End Class
