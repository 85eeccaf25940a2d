Namespace MiniCAD.Updates
    ''' <summary>
    ''' Dati di una versione disponibile letti dal file version.json del server.
    ''' </summary>
    Friend Class UpdateInfo

        Public Sub New()
            Version = ""
            FileName = ""
            ReleaseNotes = ""
        End Sub

        Public Property Version As String
        Public Property FileName As String
        Public Property ReleaseNotes As String
    End Class
End Namespace
