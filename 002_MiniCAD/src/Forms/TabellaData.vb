' Plain data holders with defaults: a table row with an include flag, a quantity and text fields,
' and a named preset holding per-column visibility flags plus row and text heights.
Imports System.Collections.Generic

Namespace MiniCAD.Forms
    Friend Class TabellaRowData
        Public Property IsLocaleHeader As Boolean = False
        ''' <summary>
        ''' Rows default to included, quantity 1, and empty strings rather than Nothing.
        ''' </summary>
        Public Property Include As Boolean = True
        Public Property Posizione As String = ""
        Public Property Qty As Integer = 1
        Public Property Modello As String = ""
        Public Property Descrizione As String = ""
        Public Property DbItaliano As String = ""
        Public Property KWGas As String = ""
        Public Property KWatt As String = ""
        Public Property DimL As String = ""
        Public Property DimH As String = ""
        Public Property DimP As String = ""
        Public Property Peso As String = ""
    End Class

    Friend Class TabellaPresetData
        Public Property Name As String = ""
        ''' <summary>
        ''' Each preset creates its own dictionary, so presets never share entries.
        ''' </summary>
        Public Property ColVisibility As New Dictionary(Of String, Boolean)
        Public Property RowHeight As Double = 50.0
        Public Property TextHeight As Double = 7.0
    End Class
End Namespace
