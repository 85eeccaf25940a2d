''' <summary>
''' Holds detail fields for one item as plain strings, including figures such as price, weight,
''' power and dimensions, which callers must parse themselves. Every string property starts as an
''' empty string rather than Nothing, and Allegati starts empty.
''' </summary>
Public Class AcadSelectorArticoloDetail
    Public Property Modello As String = ""
    Public Property DbItaliano As String = ""
    Public Property Marca As String = ""
    Public Property Fornitore As String = ""
    Public Property AcadBlk2D As String = ""
    Public Property AcadBlk3D As String = ""
    Public Property Immagine As String = "" 'Path in acad
    Public Property L01Codice As String = ""
    Public Property L01Validita As String = ""
    ''' <summary>
    ''' Kept as text like the other figures; no conversion to a number happens here.
    ''' </summary>
    Public Property L01PrezzoUnit As String = ""
    Public Property Dimensioni As String = "" 'Dimensioni B/H/W ecc.
    Public Property Peso As String = ""
    Public Property Volume As String = ""
    Public Property KCal As String = ""
    Public Property KWatt As String = ""
    Public Property AlimentazioneItaliano As String = ""
    Public Property DimensioniInterneForno As String = "" 'Dimensioni B/H/W ecc.
    Public Property Larghezza As String = ""
    Public Property Profondita As String = ""
    Public Property Altezza As String = ""

    ''' <summary>
    ''' Each instance gets its own dictionary, so entries added to one object are not shared with
    ''' another.
    ''' </summary>
    Public Property Allegati As New Dictionary(Of String, String)

End Class
