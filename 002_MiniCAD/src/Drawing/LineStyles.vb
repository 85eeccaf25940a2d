' Maps line-type names to dash patterns for screen drawing and for DXF output, and converts line
' weights in millimetres to screen and print widths. Lookups ignore case and treat Nothing as an
' unknown name. CONTINUOUS and any unknown name get no pattern, so they draw solid. ApplyLineType
' and ApplyThickJoins set up a GDI+ Pen from these values.
Imports System.Drawing.Drawing2D

Namespace MiniCAD.Drawing
    Public Module LineStyles

        Public ReadOnly LineTypeNames As String() =
          {"CONTINUOUS", "DASHED", "HIDDEN", "CENTER", "DASHDOT", "DOT", "PHANTOM"}

        Public ReadOnly LineWeights As Double() =
          {0, 0.13, 0.18, 0.25, 0.35, 0.5, 0.7, 1.0, 1.4, 2.0}

        Public Const DefaultLineWeight As Double = 0.25

        ''' <summary>
        ''' Dash and gap lengths alternate, in units that ApplyLineType scales.
        ''' </summary>
        Public Function GetScreenPattern(lineType As String) As Single()
            Select Case (If(lineType, "")).ToUpperInvariant()
                Case "DASHED" : Return {12.0F, 6.0F}
                Case "HIDDEN" : Return {6.0F, 4.0F}
                Case "CENTER" : Return {24.0F, 5.0F, 5.0F, 5.0F}
                Case "DASHDOT" : Return {14.0F, 5.0F, 2.0F, 5.0F}
                Case "DOT" : Return {2.0F, 4.0F}
                Case "PHANTOM" : Return {24.0F, 5.0F, 5.0F, 5.0F, 5.0F, 5.0F}
                Case Else : Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' Follows the DXF convention: positive values are dashes, negative values are gaps, and
        ''' zero is a dot.
        ''' </summary>
        Public Function GetDxfPattern(lineType As String) As Double()
            Select Case (If(lineType, "")).ToUpperInvariant()
                Case "DASHED" : Return {12.7, -6.35}
                Case "HIDDEN" : Return {6.35, -3.175}
                Case "CENTER" : Return {31.75, -6.35, 6.35, -6.35}
                Case "DASHDOT" : Return {12.7, -6.35, 0, -6.35}
                Case "DOT" : Return {0, -6.35}
                Case "PHANTOM" : Return {31.75, -6.35, 6.35, -6.35, 6.35, -6.35}
                Case Else : Return Nothing
            End Select
        End Function

        Public Function GetDxfDescription(lineType As String) As String
            Select Case (If(lineType, "")).ToUpperInvariant()
                Case "DASHED" : Return "Dashed __ __ __ __"
                Case "HIDDEN" : Return "Hidden _ _ _ _ _ _"
                Case "CENTER" : Return "Center ____ _ ____ _"
                Case "DASHDOT" : Return "Dash dot __ . __ ."
                Case "DOT" : Return "Dot . . . . . . . ."
                Case "PHANTOM" : Return "Phantom ____ _ _ ____"
                Case Else : Return "Solid line"
            End Select
        End Function

        Public Function IsDashed(lineType As String) As Boolean
            Return GetScreenPattern(lineType) IsNot Nothing
        End Function

        ''' <summary>
        ''' Up to 0.25 mm, with a small margin for rounding, the result is 0, the GDI+ hairline
        ''' width. Heavier weights convert at 96 pixels per inch but never fall below 1.6: 0.35 mm
        ''' gives 1.32, which is raised to 1.6, while 0.7 mm gives 2.65.
        ''' </summary>
        Public Function ScreenWidthPx(lineWeightMm As Double) As Single
            If lineWeightMm <= 0.251 Then Return 0.0F   ' up to 0.25 mm -> hairline
            Return Math.Max(1.6F, CSng(lineWeightMm * 96.0 / 25.4))
        End Function

        Public Function PrintWidthMm(lineWeightMm As Double, minWidthMm As Single) As Single
            Return Math.Max(minWidthMm, CSng(lineWeightMm))
        End Function

        ''' <summary>
        ''' GDI+ measures dash lengths in multiples of the pen width, so each element is divided by
        ''' the width to keep it at pattern times unitLength. For example, DASHED at unitLength 1 on
        ''' a 2-wide pen becomes {6, 3}, which draws as 12 and 6. A width of 0 is treated as 1, and
        ''' every element is kept at 0.1 or more so none is zero.
        ''' </summary>
        Public Sub ApplyLineType(pen As Pen, lineType As String, unitLength As Single)
            Dim pattern = GetScreenPattern(lineType)
            If pattern Is Nothing Then Return
            Dim w As Single = If(pen.Width > 0, pen.Width, 1.0F)
            Dim dp(pattern.Length - 1) As Single
            For i = 0 To pattern.Length - 1
                dp(i) = Math.Max(0.1F, pattern(i) * unitLength / w)
            Next
            pen.DashPattern = dp
        End Sub

        ''' <summary>
        ''' Only pens wider than 1.5 get round joins and caps; thinner pens keep their existing
        ''' ends.
        ''' </summary>
        Public Sub ApplyThickJoins(pen As Pen)
            If pen.Width <= 1.5F Then Return
            pen.LineJoin = LineJoin.Round
            pen.StartCap = LineCap.Round
            pen.EndCap = LineCap.Round
            pen.DashCap = DashCap.Round
        End Sub

    End Module
End Namespace
