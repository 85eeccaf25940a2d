' Plain data holders with no logic: one item's text fields plus an insertion point, and a column
' definition with an id, a header, a width ratio and a visibility flag.
Namespace MiniCAD.Forms
    Friend Class TabellaItemInfo
        Public Property Posizione As String = ""
        Public Property Modello As String = ""
        Public Property Descrizione As String = ""
        Public Property DbItaliano As String = ""
        Public Property KWGas As String = ""
        Public Property KWatt As String = ""
        Public Property DimL As String = ""
        Public Property DimH As String = ""
        Public Property DimP As String = ""
        Public Property Peso As String = ""
        ''' <summary>
        ''' Items start as "Orfani" and not flagged as a locale until a caller sets these two.
        ''' </summary>
        Public Property LocaleName As String = "Orfani"
        Public Property IsLocale As Boolean = False
        Public Property InsertionPoint As PointF
    End Class

    Friend Class TabellaColumnDef
        Public Property Id As String = ""
        Public Property Header As String = ""
        ''' <summary>
        ''' Defaults to 0.1 until a caller sets it.
        ''' </summary>
        Public Property WidthRatio As Single = 0.1F
        Public Property Visible As Boolean = True
    End Class
End Namespace
