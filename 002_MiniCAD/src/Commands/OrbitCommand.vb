' Rotates the 3D view around its target while the left button is dragged. Activate forces the 3D
' view on and recomputes the viewport coefficients. A press starts a drag and puts the canvas into
' fast preview. Each move turns horizontal pixel deltas into azimuth and vertical ones into
' clamped elevation. Releasing ends the drag and redraws the scene without fast preview.
Imports System.Drawing
Imports System.Windows.Forms
Imports MiniCAD.Drawing

Namespace MiniCAD.Commands

    ''' <summary>
    ''' Comando ORBITA 3D — ruota la vista prospettica intorno al target.
    ''' Click sinistro + trascinamento per orbitare.
    ''' ESC per uscire.
    ''' </summary>
    Public Class OrbitCommand
        Inherits CommandBase

        Private _dragging As Boolean = False
        Private _lastScreen As Point          ' posizione schermo, non world
        Private _hasMoved As Boolean = False  ' True dopo il primo movimento reale

        Public Sub New(canvas As DrawingCanvas)
            MyBase.New(canvas)
        End Sub

        Public Overrides Sub Activate()
            MyBase.Activate()
            ' Forza attivazione della vista 3D (non toggle)
            _canvas.Viewport3D.Is3DViewActive = True
            _canvas.Viewport3D.UpdateCoefficients()
            SetPrompt("Orbita 3D — trascina per ruotare  |  ESC per uscire")
            _canvas.Cursor = Cursors.SizeAll
        End Sub

        ''' <summary>
        ''' Both the flag reset and the scene invalidation run only while fast preview is still on,
        ''' as when the command ends in the middle of a drag.
        ''' </summary>
        Public Overrides Sub Deactivate()
            _canvas.Cursor = Cursors.Cross
            If _canvas.FastPreviewMode Then _canvas.FastPreviewMode = False : _canvas.InvalidateScene()
            MyBase.Deactivate()
        End Sub

        Public Overrides Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF)
            If e.Button = MouseButtons.Left Then
                _dragging = True
                _lastScreen = e.Location
                ' Reset on every press, so each new drag again ignores jitter of 2 pixels or less.
                _hasMoved = False
                _canvas.FastPreviewMode = True
            End If
        End Sub

        Public Overrides Sub OnMouseMove(e As MouseEventArgs, worldPt As PointF)
            If Not _dragging Then Return

            Dim deltaX As Integer = e.X - _lastScreen.X
            Dim deltaY As Integer = e.Y - _lastScreen.Y

            ' Aggiorna segnale di movimento reale solo su delta significativo
            If Math.Abs(deltaX) > 2 OrElse Math.Abs(deltaY) > 2 Then _hasMoved = True

            ' _lastScreen is not advanced before the threshold is crossed, so deltas are measured
            ' from the press point and a slow 3-pixel drift is applied all at once. The rate is
            ' half a degree per pixel: 10 px right adds 5 to azimuth, and 10 px down subtracts 5
            ' from elevation. Elevation is kept within -89..89, so 88 with deltaY -4 would give 90
            ' and is clamped to 89.
            If _hasMoved Then
                _canvas.Viewport3D.AzimuthDeg += deltaX * 0.5
                _canvas.Viewport3D.ElevationDeg = Math.Max(-89.0, Math.Min(89.0,
                    _canvas.Viewport3D.ElevationDeg - deltaY * 0.5))
                _canvas.Viewport3D.UpdateCoefficients()
                _lastScreen = e.Location
                _canvas.InvalidateScene()
            End If
        End Sub

        Public Overrides Sub OnMouseUp(e As MouseEventArgs, worldPt As PointF)
            If e.Button = MouseButtons.Left Then
                _dragging = False
                _canvas.FastPreviewMode = False
                _canvas.InvalidateScene()
            End If
        End Sub

        Public Overrides Sub OnKeyDown(e As KeyEventArgs)
            If e.KeyCode = Keys.Escape Then Cancel()
        End Sub

        Public Overrides Sub DrawPreview(g As Graphics, vp As Viewport)
        End Sub

    End Class

End Namespace
