' Two plain data holders: one for a family node that points to its parent through Father, one for
' an article row under a family with descriptive text fields. Every string property starts as an
' empty string rather than Nothing.
Option Explicit On
Option Strict On

Public Class AcadSelectorFamiglia
    Public Property Idx As Integer
    Public Property Father As Integer
    Public Property Italiano As String = ""
End Class

Public Class AcadSelectorArticolo
    Public Property Idx As Integer
    Public Property Father As Integer
    Public Property Modello As String = ""
    Public Property DbItaliano As String = ""
    Public Property Marca As String = ""
    Public Property Fornitore As String = ""
    Public Property AcadBlk2D As String = ""
    Public Property AcadBlk3D As String = ""
    Public Property Immagine As String = ""
    Public Property Dimensioni As String = ""
    Public Property Kwatt As String = ""
    Public Property Kcal As String = ""
    Public Property Peso As String = ""
End Class
