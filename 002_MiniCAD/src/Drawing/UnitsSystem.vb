Option Strict On
Option Explicit On

Namespace MiniCAD.Drawing

    ' ============================================================
    '  UNITÀ DEL DISEGNO - Moduli e Sistema di Conversione
    ' ============================================================
    ' • Module UnitsSystem : metodi statici di conversione
    ' • Module DrawingUnitsContext : unità corrente condivisa
    ' ============================================================

    ''' <summary>
    ''' Scope ambient: unità di disegno corrente, condivisa dal codice
    ''' che non riceve l'unità come parametro.
    ''' </summary>
    Module DrawingUnitsContext
        ''' <summary>
        ''' One value shared by the whole program, so every reader without its own unit parameter
        ''' sees a change at once.
        ''' </summary>
        Public Current As DrawingUnits = DrawingUnits.Millimeters
    End Module

    ''' <summary>
    ''' Metodi UTILI per la gestione delle unità.
    ''' ==========================================
    ''' 1. Nomi, simboli, fattori di conversione.
    ''' 2. Metodi statici quindi pronto all'uso.
    ''' 3. Estendibilità: una nuova unità va aggiunta in coda all'enum e registrata qui.
    ''' Nessuna dipendenza da oggetti del documento o del viewport.
    ''' </summary>
    Public Module UnitsSystem

        ''' <summary>Nome lungo</summary>
        Public Function UnitName(ByVal u As DrawingUnits) As String
            ' Each unit appended to the enum needs a case here, in UnitSymbol and in
            ' ToMillimeters; otherwise it falls through to the Case Else defaults.
            Select Case u
                Case DrawingUnits.Unitless : Return "Senza unità"
                Case DrawingUnits.Inches : Return "Pollici (in)"
                Case DrawingUnits.Feet : Return "Piedi (ft)"
                Case DrawingUnits.Millimeters : Return "Millimetri (mm)"
                Case DrawingUnits.Centimeters : Return "Centimetri (cm)"
                Case DrawingUnits.Meters : Return "Metri (m)"
                Case DrawingUnits.Kilometers : Return "Chilometri (km)"
                Case DrawingUnits.Microns : Return "Micron (µm)"
                Case DrawingUnits.Decimeters : Return "Decimetri (dm)"
                Case Else : Return "Sconosciuto"
            End Select
        End Function

        ''' <summary>Simbolo breve</summary>
        Public Function UnitSymbol(ByVal u As DrawingUnits) As String
            ' Unitless and any unlisted value give an empty symbol, so text built with it shows a
            ' bare number.
            Select Case u
                Case DrawingUnits.Inches : Return "in"
                Case DrawingUnits.Feet : Return "ft"
                Case DrawingUnits.Millimeters : Return "mm"
                Case DrawingUnits.Centimeters : Return "cm"
                Case DrawingUnits.Meters : Return "m"
                Case DrawingUnits.Kilometers : Return "km"
                Case DrawingUnits.Microns : Return "µm"
                Case DrawingUnits.Decimeters : Return "dm"
                Case Else : Return "" 'Senza unità
            End Select
        End Function

        '' -- CONVERSIONE --

        ''' <summary>
        ''' Fattore di conversione verso il millimetro (mm).
        '''  mm = valore * ToMillimeters(u)
        ''' </summary>
        Public Function ToMillimeters(ByVal u As DrawingUnits) As Double
            ' Unitless and unlisted values get factor 1 and behave like millimetres. No case
            ' returns zero, so ConversionFactor and FromInternalMm never divide by zero.
            Select Case u
                Case DrawingUnits.Microns : Return 0.001 ' 1µm = 0.001 mm
                Case DrawingUnits.Millimeters : Return 1.0
                Case DrawingUnits.Centimeters : Return 10.0
                Case DrawingUnits.Decimeters : Return 100.0
                Case DrawingUnits.Meters : Return 1000.0
                Case DrawingUnits.Kilometers : Return 1000000.0
                Case DrawingUnits.Inches : Return 25.4
                Case DrawingUnits.Feet : Return 304.8
                Case Else
                    Return 1.0
            End Select
        End Function

        ''' <summary>
        ''' Fattore di conversione da src a dst.
        ''' value_dst = value_src * ConversionFactor(src, dst)
        ''' </summary>
        Public Function ConversionFactor(ByVal src As DrawingUnits,
                                         ByVal dst As DrawingUnits) As Double
            ' The conversion goes through millimetres: inches to centimetres is 25.4 / 10 = 2.54,
            ' and feet to inches is 304.8 / 25.4 = 12.
            Return ToMillimeters(src) / ToMillimeters(dst)
        End Function

        ''' <summary>
        ''' Converte un valore dall'unità corrente a millimetri (interno).
        ''' </summary>
        Public Function ToInternalMm(ByVal displayValue As Double,
                                     ByVal u As DrawingUnits) As Double

            ' Example: 3 inches give 3 * 25.4 = 76.2 mm.
            Return displayValue * ToMillimeters(u)
        End Function

        ''' <summary>
        ''' Converte da millimetri (interno) all'unità di display.
        ''' </summary>
        Public Function FromInternalMm(ByVal mmValue As Double,
                                       ByVal u As DrawingUnits) As Double

            ' Example: 1500 mm shown in metres gives 1500 / 1000 = 1.5.
            Return mmValue / ToMillimeters(u)
        End Function

        ''' <summary>
        ''' Unità di uso comune, per UI (Sentinella inclusa).
        ''' </summary>
        Public Function AllUnits() As DrawingUnits()
            ' Each call returns a new array, so a caller may reorder or edit it. Kilometers and
            ' Microns are not listed, though the conversions handle them.
            Return New DrawingUnits() {
                DrawingUnits.Unitless,
                DrawingUnits.Millimeters,
                DrawingUnits.Centimeters,
                DrawingUnits.Decimeters,
                DrawingUnits.Meters,
                DrawingUnits.Inches,
                DrawingUnits.Feet
            }
        End Function

    End Module
End Namespace
