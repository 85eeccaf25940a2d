' Defines a single-line text entity that draws itself through a Viewport, hit-tests and reports
' bounds in world units, and applies move, rotate, scale and mirror edits. Draw converts the
' anchor and height to screen space and picks a pixel or millimetre font depending on IsPrinting.
' It then shifts the string by its measured size to honour the alignment codes. Edits change only
' InsertionPoint, RotationDeg and Height, and the layout is rebuilt from these on every draw.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports MiniCAD.Drawing

Namespace MiniCAD.Entities

    ''' <summary>
    ''' Text entity: single-line text anchored at an insertion point.
    ''' The insertion point is the bottom-left of the first line of text.
    ''' RotationDeg rotates the text around its insertion point.
    ''' Height is the text height in world units.
    ''' </summary>
    Public Class TextEntity
        Inherits EntityBase

        Public Property InsertionPoint As PointF
        Public Property TextContent As String = ""
        Public Property Height As Double = 2.5
        Public Property RotationDeg As Double = 0.0
        Public Property HorizontalAlignment As Integer = 0   ' 0=Left, 1=Center, 2=Right
        Public Property VerticalAlignment As Integer = 0     ' 0=Baseline, 1=Top, 2=Middle, 3=Bottom
        Public Property FontName As String = "Arial"
        Public Property Bold As Boolean = False
        Public Property Italic As Boolean = False
        Public Property NoMinPrintSize As Boolean = False
        Public Property AttributeTag As String = ""

        Public Sub New(insertPt As PointF, text As String, height As Double)
            MyBase.New()
            Me.InsertionPoint = insertPt
            Me.TextContent = text
            Me.Height = height
        End Sub

        Public Overrides Function EntityType() As String
            Return "TEXT"
        End Function

        Public Overrides Sub Draw(g As Graphics, vp As Viewport)
            ' Hidden entities and empty text return before any font or transform work.
            If Not IsVisible OrElse String.IsNullOrEmpty(TextContent) Then Exit Sub

            Dim sp As PointF = vp.WorldToScreen(InsertionPoint)
            Dim screenH As Single = CSng(vp.WorldLenToScreen(Height))

            ' When printing, the size is raised to at least MinPrintFontSizeMm unless
            ' NoMinPrintSize is set. On screen, text smaller than 4 pixels is skipped: a height
            ' that maps to 3 px is simply not drawn.
            If IsPrinting Then
                If Not NoMinPrintSize Then screenH = Math.Max(screenH, CSng(MinPrintFontSizeMm))
            Else
                If screenH < 4 Then Exit Sub
            End If

            ' Save state, translate to insertion point, apply rotation
            Dim saved As GraphicsState = g.Save()
            Try
                g.TranslateTransform(sp.X, sp.Y)
                ' The angle is negated because GDI+ turns positive angles clockwise on screen.
                ' Rotation happens about the translated origin, which is the insertion point.
                g.RotateTransform(CSng(-RotationDeg))

                ' Regular is zero, so OR-ing the two choices gives Regular, Bold, Italic or both.
                Dim fs As FontStyle = CType((If(Bold, FontStyle.Bold, FontStyle.Regular) Or
                                          If(Italic, FontStyle.Italic, FontStyle.Regular)), FontStyle)
                ' The unit must match screenH: pixels on screen, millimetres when printing, where
                ' the minimum was applied in millimetres.
                Dim gu As GraphicsUnit = If(IsPrinting, GraphicsUnit.Millimeter, GraphicsUnit.Pixel)
                Using fnt As New Font(If(String.IsNullOrEmpty(FontName), "Arial", FontName), screenH, fs, gu)
                    ' The measured size, which includes GDI+ padding, drives all alignment offsets
                    ' below.
                    Dim sz As SizeF = g.MeasureString(TextContent, fnt)
                    Dim xOff As Single = 0, yOff As Single = 0

                    ' For a measured width of 40, Center shifts by -20 and Right by -40. Any other
                    ' code leaves the text left-aligned at 0.
                    Select Case HorizontalAlignment
                        Case 1 : xOff = -sz.Width / 2
                        Case 2 : xOff = -sz.Width
                    End Select
                    Select Case VerticalAlignment
                        Case 1 : yOff = -sz.Height         ' top of text sits below insertion point
                        Case 2 : yOff = -sz.Height / 2     ' middle
                        Case 3 : yOff = 0                  ' bottom: text sits above insertion point
                        ' The baseline is approximated as 80% of the measured height, so a height
                        ' of 20 gives yOff -16. Unrecognised codes also fall here.
                        Case Else : yOff = -sz.Height * 0.8F  ' baseline
                    End Select

                    Using br As Brush = MakeBrush()
                        g.DrawString(TextContent, fnt, br, xOff, yOff)
                    End Using
                End Using
            Finally
                ' Restoring in Finally keeps the translation and rotation from leaking into later
                ' drawing, even if font creation or drawing throws.
                g.Restore(saved)
            End Try
        End Sub

        Public Overrides Function HitTest(worldPt As PointF, tolerance As Double) As Boolean
            Dim dx = worldPt.X - InsertionPoint.X
            Dim dy = worldPt.Y - InsertionPoint.Y
            ' A hit is any point within max(tolerance, 2×Height) of the anchor. At height 2.5 that
            ' is 5 units, whatever the text length.
            Return Math.Sqrt(Math.Pow(dx, 2) + Math.Pow(dy, 2)) <= Math.Max(tolerance, Height * 2.0)
        End Function

        Public Overrides Function GetBoundingBox() As RectangleF?
            Dim h As Single = CSng(Height)
            ' Width is estimated at 0.6×Height per character, ignoring rotation and alignment.
            ' "ABCD" at height 2.5 gives a 6 by 2.5 box starting at the anchor.
            Dim w As Single = CSng(Height * TextContent.Length * 0.6)
            Return New RectangleF(InsertionPoint.X, InsertionPoint.Y, w, h)
        End Function

        Public Overrides Function GetOsnapPoints() As List(Of OsnapPoint)
            Return New List(Of OsnapPoint) From {
                New OsnapPoint(OsnapType.NodePoint, InsertionPoint, Nothing)
            }
        End Function

        Public Overrides Sub Move(dx As Double, dy As Double)
            InsertionPoint = New PointF(CSng(InsertionPoint.X + dx), CSng(InsertionPoint.Y + dy))
        End Sub

        Public Overrides Sub Rotate(pivot As PointF, angleDeg As Double)
            InsertionPoint = RotatePoint(InsertionPoint, pivot, angleDeg)
            ' The text angle accumulates the same turn as its anchor, so it keeps facing the same
            ' way relative to the pivot.
            RotationDeg = NormalizeAngle(RotationDeg + angleDeg)
        End Sub

        Public Overrides Sub Scale(pivot As PointF, factor As Double)
            InsertionPoint = ScalePoint(InsertionPoint, pivot, factor)
            ' Abs keeps Height positive for negative factors, while the anchor still flips through
            ' the pivot.
            Height *= Math.Abs(factor)
        End Sub

        Public Overrides Sub Mirror(lineA As PointF, lineB As PointF)
            InsertionPoint = MirrorPoint(InsertionPoint, lineA, lineB)
            ' Reflected angle: 2·θ_line − θ_rot
            Dim lineAngle As Double = Math.Atan2(lineB.Y - lineA.Y, lineB.X - lineA.X) * 180.0 / Math.PI
            ' A mirror line along the X axis (0°) turns text at 30° into -30° before
            ' normalisation.
            RotationDeg = NormalizeAngle(2 * lineAngle - RotationDeg)
        End Sub

        Public Overrides Function Clone() As EntityBase
            ' Handle is copied too, so the clone carries the same identifier as the source.
            Dim t As New TextEntity(InsertionPoint, TextContent, Height) With {
                .Handle = Handle, .Layer = Layer, .EntityColor = EntityColor,
                .RotationDeg = RotationDeg, .HorizontalAlignment = HorizontalAlignment,
                .VerticalAlignment = VerticalAlignment, .MaterialColor = MaterialColor,
                .MaterialSpecular = MaterialSpecular, .MaterialShininess = MaterialShininess,
                .FontName = FontName, .Bold = Bold, .Italic = Italic,
                .NoMinPrintSize = NoMinPrintSize, .AttributeTag = AttributeTag
            }
            Return t
        End Function

    End Class

End Namespace
