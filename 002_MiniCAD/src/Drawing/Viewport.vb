Namespace MiniCAD.Drawing
    ''' <summary>
    ''' Oggetto che rappresenta la vista attuale
    ''' sullo schermo utente. Lo utilizziamo
    ''' per rendere piu facili gli spostamenti
    ''' delle componenti grafiche sullo schermo
    ''' con la trasformazione mondo-schermo.
    ''' </summary>
    Public Class Viewport
        ''' <summary>
        ''' Coordinata X del mondo all'origine della vista
        ''' </summary>
        Public Property OriginX As Double = -100.0
        ''' <summary>
        ''' Coordinata Y del mondo all'origine della vista
        ''' </summary>
        Public Property OriginY As Double = 100.0
        ''' <summary>
        ''' Scala del ViewPort (pixel per unità mondo)
        ''' </summary>
        Public Property Scale As Double = 0.1
        ''' <summary>
        ''' Larghezza del canvas in pixel
        ''' </summary>
        Public Property CanvasWidth As Integer = 800
        ''' <summary>
        ''' Altezza del canvas in pixel
        ''' </summary>
        Public Property CanvasHeight As Integer = 600

        ''' <summary>
        ''' Keeps the property defaults without centring: at Scale 0.1, world (0, 0) lands at screen
        ''' (10, 10).
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ByVal canvasW As Integer, ByVal canvasH As Integer)
            CanvasWidth = canvasW
            CanvasHeight = canvasH
            CenterOnOrigin()
        End Sub


        ''' <summary>
        ''' Example with 800 x 600 and Scale 0.1: OriginX = -4000 and OriginY = 3000, so world (0,
        ''' 0) maps to screen (400, 300). Scale must be non-zero here and in every division below.
        ''' </summary>
        Public Sub CenterOnOrigin()
            OriginX = -(CanvasWidth / 2.0) / Scale
            OriginY = (CanvasHeight / 2.0) / Scale
        End Sub

        ''' <summary>
        ''' Converti coordinate WORLD → SCREEN.
        '''   screen_x =  (world_x - OriginX) * Scale
        '''   screen_y = -(world_y - OriginY) * Scale
        ''' </summary>
        Public Function WorldToScreen(ByVal worldX As Double, ByVal worldY As Double) As PointF
            ' Screen Y grows downward while world Y grows upward, hence the swapped subtraction.
            ' Results are narrowed to Single, so very large coordinates lose precision.
            Return New PointF(
                CSng((worldX - OriginX) * Scale),
                CSng((OriginY - worldY) * Scale))
        End Function

        Public Function WorldToScreen(ByVal pt As PointF) As PointF
            Return WorldToScreen(CDbl(pt.X), CDbl(pt.Y))
        End Function

        ''' <summary>
        ''' Inversa : world = screen / Scale + Origin.
        ''' </summary>
        Public Function ScreenToWorld(ByVal screenX As Double, ByVal screenY As Double) As PointF
            Return New PointF(
                CSng(screenX / Scale + OriginX),
                CSng(OriginY - screenY / Scale))
        End Function

        Public Function ScreenToWorld(ByVal pt As PointF) As PointF
            Return ScreenToWorld(CDbl(pt.X), CDbl(pt.Y))
        End Function

        ''' <summary>
        ''' Centra la vista sul punto world dato.
        ''' </summary>
        Public Sub CenterOn(ByVal worldX As Double, ByVal worldY As Double)
            OriginX = worldX - CanvasWidth / 2.0 / Scale
            OriginY = worldY + CanvasHeight / 2.0 / Scale
        End Sub

        ''' <summary>
        ''' Pan: sposta la vista in pixel schermo.
        ''' dx positivo → il contenuto si sposta a destra
        ''' dy positivo → guardo piu' a Nord
        ''' </summary>
        Public Sub PanByPixels(ByVal dx As Double, ByVal dy As Double)
            ' Origin moves opposite to the drag, divided by Scale to turn pixels into world units;
            ' a positive dy moves content down on screen.
            OriginX -= dx / Scale
            OriginY += dy / Scale
        End Sub

        ''' <summary>
        ''' Zoom centrato su un punto screen fisso: il punto resta sotto il puntatore.
        ''' Processo:
        '''   1. Calcola dove quel punto e nel mondo
        '''   2. Aggiusta Scale
        '''   3. Ricalcola Origin cosi il punto resta al screen esatto screenX/Y
        ''' </summary>
        Public Sub ZoomAt(ByVal screenX As Double, ByVal screenY As Double, ByVal factor As Double)
            ' The world point is read with the old Scale, and Origin is rebuilt with the clamped
            ' Scale, so the point stays under the cursor even when the clamp stops the zoom.
            Dim wx As Double = screenX / Scale + OriginX
            Dim wy As Double = OriginY - screenY / Scale
            Scale *= factor
            If Scale < 0.001 Then Scale = 0.001
            If Scale > 100000.0 Then Scale = 100000.0
            OriginX = wx - screenX / Scale
            OriginY = wy + screenY / Scale
        End Sub

        ''' <summary>
        ''' Zoom che contiene tutto un rettangolo.
        ''' </summary>
        Public Sub ZoomToRect(ByVal minX As Double, ByVal minY As Double, _
                               ByVal maxX As Double, ByVal maxY As Double)
            Dim w As Double = maxX - minX
            Dim h As Double = maxY - minY
            ' A point or a flat extent would give an infinite Scale, so a size below 0.001 is
            ' replaced by 10 world units.
            If w < 0.001 Then w = 10.0
            If h < 0.001 Then h = 10.0
            Dim padding As Double = 0.1
            ' The 10% padding leaves a margin. Example: a 1000 x 500 rectangle on 800 x 600 gives
            ' sx ≈ 0.727 and sy ≈ 1.09, so Scale is 0.727 and the width fits. Unlike ZoomAt, the
            ' result is not clamped.
            Dim sx As Double = CanvasWidth / (w * (1 + padding))
            Dim sy As Double = CanvasHeight / (h * (1 + padding))
            Scale = Math.Min(sx, sy)
            Dim cx As Double = (minX + maxX) / 2.0
            Dim cy As Double = (minY + maxY) / 2.0
            CenterOn(cx, cy)
        End Sub


        ''' <summary>
        ''' Converti una lunghezza world a pixel schermo (zoom corrente).
        ''' </summary>
        Public Function WorldLenToScreen(ByVal len As Double) As Double
            Return len * Scale
        End Function

        Public Function ScreenLenToWorld(ByVal px As Double) As Double
            Return px / Scale
        End Function

        ''' <summary>
        ''' Restituisce un nuovo viewport con origin spostata.
        ''' </summary>
        Friend Function WithOffset(ByVal dx As Double, ByVal dy As Double) As Viewport
            ' The offsets dx and dy are in world units; the copy leaves this viewport untouched.
            Dim vp As New Viewport()

            vp.OriginX = OriginX - dx
            vp.OriginY = OriginY - dy
            vp.Scale = Scale
            vp.CanvasWidth = CanvasWidth
            vp.CanvasHeight = CanvasHeight

            Return vp
        End Function

    End Class
End Namespace
