Namespace MiniCAD.Forms

    ''' <summary>
    ''' Opzione di formato immagine (descrizione + valore tecnico).
    ''' </summary>
    Friend Class AISizeOption

        Public Property DisplayName As String = ""
        Public Property Value       As String = ""

        ''' <summary>
        ''' List controls show ToString, so users see DisplayName while Value carries the technical
        ''' value.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return DisplayName
        End Function

    End Class

End Namespace
