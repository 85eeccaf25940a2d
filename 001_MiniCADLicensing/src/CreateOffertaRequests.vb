''' <summary>
''' Plain data shapes for creating an offer: items are grouped into named chapters, and a result
''' carries counts.
''' </summary>
Public Class CreateOffertaResult
    Property OfferIdx As Integer
    Property NCapitoli As Integer
    Property NArticoli As Integer
    Property NFuoriCatalogo As Integer
End Class

Public Class CreateOffertaCapitolo
    Property Nome As String = ""
    ''' <summary>
    ''' Starts as an empty list, never Nothing.
    ''' </summary>
    Property Articoli As List(Of CreateOffertaArticolo) = New List(Of CreateOffertaArticolo)
End Class
Public Class CreateOffertaArticolo
    Property LookupModello As String = ""
    Property Posizione As String = ""
    Property Count As Integer
End Class
