''' <summary>
''' Data shapes for editing an offer: a parent index with its chapter and article rows, plus classes
''' describing rows to delete or write, each tagged by a Kind string, and a chapter and article
''' index pair.
''' </summary>
Public Class OfferForEditResult
    Property Father As Integer
    Property Chapters As New List(Of OfferteRepository.OfferChapterEditRow)
    Property Articles As New List(Of OfferteRepository.OfferArticleEditRow)
End Class

Public Class SaveOfferEditDelete
    Property Kind As String = ""
    Property Idx As Integer
End Class
Public Class SaveOfferEditRow
    Property Kind As String = ""
    Property ChapterIdx As Integer
    Property ArticoloIdx As Integer
    Property Posizione As String = ""
    Property Modello As String = ""
    Property Descrizione As String = ""
    Property PrezzoUnitario As Double
    ''' <summary>
    ''' Defaults to 1 rather than 0, so a row built without setting it carries a quantity of 1.
    ''' </summary>
    Property Quantita As Double = 1
End Class
Public Class SaveOfferEditRowResult
    Property ChapterIdx As Integer
    Property ArticoloIdx As Integer
End Class
