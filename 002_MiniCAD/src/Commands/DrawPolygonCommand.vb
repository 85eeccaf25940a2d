' Creates a closed regular polygon as a PolylineEntity whose vertices lie on a circle around a
' picked center. Activate first asks for the side count through AskNumSides and ends the command
' if that prompt is cancelled. A click then fixes the center and moves to state 1. In state 1 a
' second click sets the radius and rotation from the cursor, or typed characters collected by
' OnKeyPress into _typedText set the side length, with OnKeyDown handling Backspace and Enter.
' Both routes build the vertices through ComputeVertices in CreatePolygon and then call Finish, so
' each activation draws one polygon.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports MiniCAD.Drawing
Imports MiniCAD.Entities

Namespace MiniCAD.Commands

    ''' <summary>
    ''' Draws a regular polygon inscribed in a circle of picked radius.
    ''' On activation, asks the user for the number of sides (default 6, range 3-1024).
    ''' Click for the center and click again to define the radius.
    ''' While waiting for the radius, the user can also type a numeric value
    ''' which is interpreted as the polygon's SIDE LENGTH using the document
    ''' units. The typed value drives the live preview and, when Enter is
    ''' pressed, converts and commits the polygon with the entered side.
    ''' The angle from the center to the picked point sets the rotation.
    ''' </summary>
    Public Class DrawPolygonCommand
        Inherits CommandBase

        ' 0 = waiting center, 1 = waiting radius / accepting typed side length
        Private _state As Integer = 0
        ''' <summary>
        ''' Kept between activations, so the next InputBox offers the last accepted count as its
        ''' default.
        ''' </summary>
        Private _numSides As Integer = 6
        Private _center As PointF
        Private _currentPt As PointF
        ' Raw keyboard input buffer (stored in document units). Empty when no
        ' value is being typed so the live mouse-driven preview is active.
        Private _typedText As String = ""


        Public Sub New(ByVal canvas As Drawing.DrawingCanvas)
            MyBase.New(canvas)
        End Sub


        Public Overrides Sub Activate()
            MyBase.Activate()
            If Not AskNumSides() Then
                Finish()
                Return
            End If
            _state = 0
            SetPrompt(Localization.Loc.T("DrawPolygonCommand_Prompt_Center", _numSides))
        End Sub


        ''' <summary>
        ''' Repeats until a count from 3 to 1024 is entered, showing a warning after each bad entry.
        ''' An empty result, which InputBox also returns on Cancel, makes it return False.
        ''' </summary>
        Private Function AskNumSides() As Boolean
            Do
                Dim s As String = InputBox(Localization.Loc.T("DrawPolygonCommand_Input_SidesPrompt"), Localization.Loc.T("DrawPolygonCommand_Input_SidesTitle"), _numSides.ToString())
                If String.IsNullOrEmpty(s) Then Return False
                Dim parsed As Integer
                ' Parsed with the invariant culture and integer style, so thousands separators are
                ' rejected. A negative number parses but then fails the range test.
                If Integer.TryParse(s.Trim(), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, parsed) AndAlso parsed >= 3 AndAlso parsed <= 1024 Then
                    _numSides = parsed
                    Return True
                End If
                MessageBox.Show(Localization.Loc.T("DrawPolygonCommand_Msg_InvalidSides"), Localization.Loc.T("DrawPolygonCommand_Input_SidesTitle"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Loop
        End Function


        ''' <summary>True while waiting for the radius, so digits/symbols
        ''' coming from the keyboard can be captured as a numeric side
        ''' length input.</summary>
        Public Overrides Function WantsRawKeyPress() As Boolean
            Return _state = 1
        End Function


        Public Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs, ByVal worldPt As PointF)
            Select Case _state
                Case 0
                    If e.Button = MouseButtons.Left Then
                        _center = worldPt
                        _currentPt = worldPt
                        ' Clears any leftover typed value so the preview starts out following the
                        ' mouse.
                        _typedText = ""
                        _state = 1
                        SetPrompt(Localization.Loc.T("DrawPolygonCommand_Prompt_Size", UnitsSystem.UnitSymbol(Document.Units)))
                    ElseIf e.Button = MouseButtons.Right Then
                        Cancel()
                    End If

                Case 1
                    If e.Button = MouseButtons.Left Then
                        ' The clicked point, snapped relative to the center, becomes vertex 0. Its
                        ' distance from the center is the circumradius and its direction is the
                        ' rotation.
                        FinalizePolygon(ApplyAngleSnap(_center, worldPt))
                    ElseIf e.Button = MouseButtons.Right Then
                        Cancel()
                    End If
            End Select
        End Sub


        Public Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs, ByVal worldPt As PointF)
            If _state = 1 Then
                worldPt = ApplyAngleSnap(_center, worldPt)
            End If
            _currentPt = worldPt
            If _state = 1 Then _canvas.Invalidate()
        End Sub


        Public Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs, ByVal worldPt As PointF)
        End Sub


        Public Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
            ' Escape cancels in any state. The other keys only matter while the size is being
            ' entered.
            If e.KeyCode = Keys.Escape Then
                Cancel()
                Return
            End If
            If _state <> 1 Then Return

            If e.KeyCode = Keys.Back Then
                If _typedText.Length > 0 Then
                    _typedText = _typedText.Substring(0, _typedText.Length - 1)
                    ShowTypedPrompt()
                End If
                ' Backspace is marked handled and suppressed even when the buffer is already
                ' empty.
                e.Handled = True
                e.SuppressKeyPress = True
                Return
            End If

            If e.KeyCode = Keys.Return Then
                ' Enter with an empty buffer is marked handled and otherwise does nothing, so a
                ' mouse click is still needed to finish.
                If _typedText.Length > 0 Then
                    Dim sideDoc As Double
                    If Double.TryParse(_typedText, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, sideDoc) AndAlso sideDoc > 0 Then
                        ' Converts side length s to circumradius R = s / (2 sin(pi/n)), after
                        ' UnitsSystem.ToInternalMm converts from document units. For a hexagon
                        ' sin(30°) = 0.5, so R = s. For a square, side 10 gives R = 10 / 1.414 ≈
                        ' 7.07.
                        Dim radiusInternal As Double = UnitsSystem.ToInternalMm(sideDoc, Document.Units) / (2 * Math.Sin(Math.PI / _numSides))
                        ' The rotation still comes from the current cursor direction, so the typed
                        ' value fixes only the size.
                        Dim angleRad As Double = CurrentAngleRad()
                        CreatePolygon(radiusInternal, angleRad)
                        Finish()
                    Else
                        ' A value that fails to parse or is not above zero, such as "1.2.3" or
                        ' "0", empties the buffer and stays in state 1 for another try.
                        _typedText = ""
                        SetPrompt(Localization.Loc.T("DrawPolygonCommand_Msg_InvalidSize"))
                    End If
                End If
                e.Handled = True
                e.SuppressKeyPress = True
            End If
        End Sub


        Public Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
            If _state <> 1 Then Return
            Dim c As Char = e.KeyChar
            ' Only digits, dot and comma are captured. A comma is stored as a dot, so "2,5" parses
            ' as 2.5 under the invariant culture. Other characters are left unhandled.
            If Char.IsDigit(c) OrElse c = "."c OrElse c = ","c Then
                _typedText &= If(c = ","c, "."c, c)
                ShowTypedPrompt()
                e.Handled = True
            End If
        End Sub


        Private Sub ShowTypedPrompt()
            SetPrompt(Localization.Loc.T("DrawPolygonCommand_Prompt_Typed", _typedText, UnitsSystem.UnitSymbol(Document.Units)))
        End Sub


        Private Function CurrentAngleRad() As Double
            Dim dx As Double = _currentPt.X - _center.X
            Dim dy As Double = _currentPt.Y - _center.Y
            ' A pointer on the center would make the Atan2 direction meaningless, so the rotation
            ' falls back to 0.
            If Math.Abs(dx) < 0.000000001 AndAlso Math.Abs(dy) < 0.000000001 Then Return 0.0
            Return Math.Atan2(dy, dx)
        End Function


        Private Function ComputeVertices(ByVal radius As Double, ByVal angleRad As Double) As List(Of PointF)
            Dim verts As New List(Of PointF)
            For i As Integer = 0 To _numSides - 1
                ' Vertex i sits at angleRad + i·2π/n, so vertex 0 lies exactly on the picked
                ' direction. With n = 4 and angle 0, the vertices fall at 0, 90, 180 and 270
                ' degrees.
                Dim a As Double = angleRad + i * 2 * Math.PI / _numSides
                verts.Add(New PointF(CSng(_center.X + radius * Math.Cos(a)), CSng(_center.Y + radius * Math.Sin(a))))
            Next
            Return verts
        End Function


        Private Sub FinalizePolygon(ByVal vertexPt As PointF)
            Dim dx As Double = vertexPt.X - _center.X
            Dim dy As Double = vertexPt.Y - _center.Y
            Dim radius As Double = Math.Sqrt(dx * dx + dy * dy)
            ' A click on the center is ignored and the command stays in state 1.
            If radius < 0.000001 Then Return
            CreatePolygon(radius, Math.Atan2(dy, dx))
            Finish()
        End Sub


        Private Sub CreatePolygon(ByVal radius As Double, ByVal angleRad As Double)
            Dim entity As New PolylineEntity(ComputeVertices(radius, angleRad), True)
            entity.Layer = Document.CurrentLayer
            entity.EntityColor = Document.CurrentColor
            entity.LineType = Document.CurrentLineType
            entity.LineWeight = Document.CurrentLineWeight
            Document.AddEntity(entity)
            _canvas.InvalidateScene()
        End Sub


        Public Overrides Sub DrawPreview(ByVal g As System.Drawing.Graphics, ByVal vp As Drawing.Viewport)
            If _state <> 1 Then Return

            Dim dx As Double = _currentPt.X - _center.X
            Dim dy As Double = _currentPt.Y - _center.Y
            Dim radius As Double = Math.Sqrt(dx * dx + dy * dy)
            ' Uses the same zero-length fallback as CurrentAngleRad, applied with the radius
            ' threshold used in this method.
            Dim angleRad As Double = If(radius > 0.000001, Math.Atan2(dy, dx), 0.0)

            ' keine Vorschau wenn Radius praktisch null
            If _typedText.Length = 0 AndAlso radius < 0.000001 Then Return

            ' If the user is typing a value, use that as the SIDE length and
            ' drive the preview from it.
            Dim sideDoc As Double
            ' A valid typed side replaces the mouse radius while the angle keeps following the
            ' cursor. An unparsable buffer such as "." falls back to the mouse radius.
            If _typedText.Length > 0 AndAlso Double.TryParse(_typedText, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, sideDoc) AndAlso sideDoc > 0 Then
                radius = UnitsSystem.ToInternalMm(sideDoc, Document.Units) / (2 * Math.Sin(Math.PI / _numSides))
            End If

            Dim verts As List(Of PointF) = ComputeVertices(radius, angleRad)
            Dim screenVerts(verts.Count - 1) As PointF
            For i As Integer = 0 To verts.Count - 1
                screenVerts(i) = vp.WorldToScreen(verts(i))
            Next

            Using pen As New Pen(Color.Yellow, 1.0F) With {.DashStyle = DashStyle.Dash}
                g.DrawPolygon(pen, screenVerts)
            End Using

            Dim sp As PointF = vp.WorldToScreen(_center)
            Using pen As New Pen(Color.LightGreen, 1.0F) With {.DashStyle = DashStyle.Dash}
                ' The dashed guide from the center to vertex 0 shows the rotation. The small cross
                ' drawn next marks the center.
                g.DrawLine(pen, sp, screenVerts(0))
            End Using
            Using pen As New Pen(Color.LightGreen, 1.0F)
                g.DrawLine(pen, sp.X - 4.0F, sp.Y, sp.X + 4.0F, sp.Y)
                g.DrawLine(pen, sp.X, sp.Y - 4.0F, sp.X, sp.Y + 4.0F)
            End Using

            ' live label: side length from the current radius
            Dim sideDocLive As Double = UnitsSystem.FromInternalMm(2 * radius * Math.Sin(Math.PI / _numSides), Document.Units)
            ' Converts the radius back to a side length, 2R sin(pi/n), in document units and shows
            ' up to two decimals. While a valid value is typed, the label echoes that value.
            Dim txt As String = sideDocLive.ToString("0.##", Globalization.CultureInfo.InvariantCulture) & " " & UnitsSystem.UnitSymbol(Document.Units)
            Using font As New Font("Segoe UI", 9.0F, FontStyle.Bold)
                Using brush As New SolidBrush(Color.LightGreen)
                    ' The label is placed 8 pixels right of and below vertex 0 on screen.
                    g.DrawString(txt, font, brush, screenVerts(0).X + 8.0F, screenVerts(0).Y + 8.0F)
                End Using
            End Using
        End Sub

    End Class

End Namespace
