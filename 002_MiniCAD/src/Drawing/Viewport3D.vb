Namespace MiniCAD.Drawing
    ''' <summary>
    ''' Stato della telecamera 3D + proiezione axonometrica.
    ''' </summary>
    Public Class Viewport3D

        '===================================================================
        '  Stato della telecamera
        ' ==================================================================
        Public Property AzimuthDeg As Double
        ''' <summary>
        ''' Changing AzimuthDeg or ElevationDeg directly has no effect on projection until
        ''' UpdateCoefficients is called.
        ''' </summary>
        Public Property ElevationDeg As Double
        Public Property Scale3D As Double

        Public Property Mode As View3DMode
        Public Property RenderMode As RenderMode3D

        Public Property ShowWireframe As Boolean
        Public Property WireframeColor As Color
        Public Property Is3DViewActive As Boolean

        ' --- Prospettiva: se attiva, AzimuthDeg e ElevationDeg
        ' non si applicano; si usano CameraX/Y/Z e TargetX/Y/Z ---
        Public Property IsPerspective As Boolean
        ''' <summary>
        ''' Changes to CameraX/Y/Z or TargetX/Y/Z take effect only after UpdatePerspectiveBasis.
        ''' </summary>
        Public Property CameraX As Double
        Public Property CameraY As Double
        Public Property CameraZ As Double
        Public Property TargetX As Double
        Public Property TargetY As Double
        Public Property TargetZ As Double

        ''' <summary>
        ''' Distance from camera to target, set by UpdatePerspectiveBasis; 1 before the first call.
        ''' </summary>
        Public ReadOnly Property FocalLength As Double
            Get
                Return _focalLength
            End Get
        End Property


        '=================================================================
        '  COEFFICIENTI DI PROIEZIONE
        ' =================================================================
        Private _focalLength As Double
        Private _cosAz, _sinAz, _cosEl, _sinEl As Double

        ''' <summary>Base della camera prospettica (forward, right, up)</summary>
        Private _fwdX, _fwdY, _fwdZ As Double
        Private _rightX, _rightY, _rightZ As Double
        Private _upX, _upY, _upZ As Double

        ''' <summary>Se il punto e dietro o troppo vicino alla camera, la divisione
        ''' per la profondita da valori altissimi: la profondita minima e 1.</summary>
        Private Const MinPerspectiveDepth As Double = 1.0

        ''' <summary>
        ''' Crea un viewport 3d in vista isometrica e modalita wireframe.
        ''' </summary>
        Public Sub New()
            ' The perspective basis stays all zero here, so perspective mode needs
            ' UpdatePerspectiveBasis first; until then every perspective point projects to (0, 0).
            AzimuthDeg = 45.0
            ElevationDeg = 30.0
            Scale3D = 1.0
            Mode = View3DMode.Isometric
            RenderMode = RenderMode3D.Wireframe
            ShowWireframe = True
            WireframeColor = Color.FromArgb(180, 200, 220)
            Is3DViewActive = False

            '-- Prospettiva ---
            IsPerspective = False
            CameraX = 0.0 : CameraY = 0.0 : CameraZ = 1680.0
            TargetX = 0.0 : TargetY = 0.0 : TargetZ = 0.0
            _focalLength = 1.0

            UpdateCoefficients()
        End Sub

        ''' <summary>
        ''' Ricalcola la base della camera dalla posizione e dal target correnti.
        ''' Chiamata dopo ogni cambio della camera.
        ''' </summary>
        Public Sub UpdatePerspectiveBasis()
            Dim fdx = TargetX - CameraX
            Dim fdy = TargetY - CameraY
            Dim fdz = TargetZ - CameraZ

            Dim flen = Math.Sqrt(fdx * fdx + fdy * fdy + fdz * fdz)
            ' Camera on the target: forward falls back to +Y with focal length 1.
            If flen < 0.000001 Then
                flen = 1.0 : fdx = 0.0 : fdy = 1.0 : fdz = 0.0
            End If

            ' Using the target distance as focal length makes points in the target's depth plane
            ' project at Scale3D times their lateral offset.
            _focalLength = flen

            ' Normalizza
            fdx /= flen : fdy /= flen : fdz /= flen

            ' Right = forward × worldUp
            Dim refX As Double = 0.0
            Dim refY As Double = 0.0
            Dim refZ As Double = 1.0
            Dim rx = fdy * refZ - fdz * refY          ' fdy
            Dim ry = fdz * refX - fdx * refZ          ' -fdx
            Dim rz = fdx * refY - fdy * refX          ' 0

            Dim rl = Math.Sqrt(rx * rx + ry * ry + rz * rz)
            ' With the default camera straight above the origin, forward is (0, 0, -1); the +Y
            ' reference then gives right (1, 0, 0) and up (0, 1, 0).
            If rl < 0.000001 Then
                ' Caso degenere: forward parallelo all'asse Z
                refX = 0.0 : refY = 1.0 : refZ = 0.0
                rx = fdy * refZ - fdz * refY
                ry = fdz * refX - fdx * refZ
                rz = fdx * refY - fdy * refX
                rl = Math.Sqrt(rx * rx + ry * ry + rz * rz)
            End If

            rx /= rl : ry /= rl : rz /= rl

            ' Up = right × forward
            Dim ux = ry * fdz - rz * fdy
            Dim uy = rz * fdx - rx * fdz
            Dim uz = rx * fdy - ry * fdx

            _fwdX = fdx : _fwdY = fdy : _fwdZ = fdz
            _rightX = rx : _rightY = ry : _rightZ = rz
            _upX = ux : _upY = uy : _upZ = uz
        End Sub

        ''' <summary>
        ''' Imposta la vista predefinita e ricalcola i coefficienti.
        ''' </summary>
        ''' <param name="mode">Vista da impostare.</param>
        Public Sub SetMode(ByVal mode As View3DMode)
            Me.Mode = mode
            ' Values with no case keep the current angles, but the coefficients are recomputed
            ' anyway. IsPerspective is not changed, and perspective mode ignores these angles.
            Select Case mode
                Case View3DMode.Isometric
                    ' 35.264 degrees is atan(1/√2), the elevation at which the three axes are
                    ' equally foreshortened.
                    AzimuthDeg = 45.0 : ElevationDeg = 35.264
                    Is3DViewActive = True
                Case View3DMode.Top
                    AzimuthDeg = 0.0 : ElevationDeg = 90.0
                    Is3DViewActive = False ' Vista dall'alto: piano XY
                Case View3DMode.Front
                    AzimuthDeg = 0.0 : ElevationDeg = 0.0
                    Is3DViewActive = True ' Modalita front
                Case View3DMode.Side
                    AzimuthDeg = 90.0 : ElevationDeg = 0.0
                    Is3DViewActive = True ' Modalita side
                Case View3DMode.IsoNW
                    AzimuthDeg = 135.0 : ElevationDeg = 35.264
                    Is3DViewActive = True
                Case View3DMode.IsoSW
                    AzimuthDeg = 225.0 : ElevationDeg = 35.264
                    Is3DViewActive = True
                Case View3DMode.IsoSE
                    AzimuthDeg = 315.0 : ElevationDeg = 35.264
                    Is3DViewActive = True
                Case View3DMode.Bottom
                    AzimuthDeg = 0.0 : ElevationDeg = -90.0
                    Is3DViewActive = True
                Case View3DMode.Left
                    AzimuthDeg = 270.0 : ElevationDeg = 0.0
                    Is3DViewActive = True
                Case View3DMode.Back
                    AzimuthDeg = 180.0 : ElevationDeg = 0.0
                    Is3DViewActive = True
            End Select

            UpdateCoefficients()
        End Sub

        ''' <summary>
        ''' Ricalcola Sin/Cos dell'azimut
        ''' e dell'elevazione attuali.
        ''' Lo usiamo per velocizzare la proiezione orto
        ''' </summary>
        Public Sub UpdateCoefficients()
            Dim az As Double = AzimuthDeg * Math.PI / 180.0
            Dim el As Double = ElevationDeg * Math.PI / 180.0
            _cosAz = Math.Cos(az)
            _sinAz = Math.Sin(az)
            _cosEl = Math.Cos(el)
            _sinEl = Math.Sin(el)
        End Sub

        ''' <summary>
        ''' RESTITUISCE LA DIREZIONE DI VISTA
        ''' VERSO IL PUNTO (wx,wy,wz)
        ''' === ==== === == == === ==== === ====
        ''' in ortografico
        '''    tutti i punti hanno la stessa direzione,
        '''    data da azimut ed elevazione
        ''' in modalita prospettica: direzione dalla camera
        '''    al punto, (W-C) normalizzato
        ''' </summary>
        Public Function ViewDirectionTo(ByVal wx As Double, ByVal wy As Double,
                                        ByVal wz As Double) _
                                        As (Double, Double, Double)

            If IsPerspective Then
                'Prospettiva
                Dim dx = wx - CameraX
                Dim dy = wy - CameraY
                Dim dz = wz - CameraZ
                Dim dist = Math.Sqrt(dx * dx + dy * dy + dz * dz)
                ' A point at the camera has no direction; +Y is returned instead of dividing by
                ' zero.
                If dist < 0.000000001 Then Return (0.0, 1.0, 0.0)
                Return (dx / dist, dy / dist, dz / dist)
            Else
                ' Unit vector along the depth axis used by ProjectDepth: a point's dot product
                ' with it equals its orthographic depth.
                Return (_sinAz * _cosEl,
                        _cosAz * _cosEl,
                        -_sinEl)
            End If
        End Function

        ''' <summary>
        ''' Restituisce la profondità (z in vista) del punto world.
        ''' </summary>
        Public Function ProjectDepth(ByVal wx As Double, ByVal wy As Double,
                                     ByVal wz As Double) As Double

            If IsPerspective Then
                'Prospettiva : proiezione sull'asse della camera
                Dim dx = wx - CameraX
                Dim dy = wy - CameraY
                Dim dz = wz - CameraZ
                ' Signed distance along forward, negative behind the camera. It is not clamped,
                ' unlike ProjectToPlane.
                Return dx * _fwdX + dy * _fwdY + dz * _fwdZ
            Else
                ' Ortogonale : punto piu' profondo = numero maggiore
                Dim ey As Double = wx * _sinAz + wy * _cosAz
                Return ey * _cosEl - wz * _sinEl
            End If
        End Function

        ''' <summary>
        ''' Restituisce (x,y) sul piano di proiezione (viewport 3d),
        ''' in modo ortogonale o prospettico a seconda della modalita attiva.
        ''' </summary>
        Public Function ProjectToPlane(ByVal wx As Double, ByVal wy As Double,
                                        ByVal wz As Double) As PointF
            Dim px, py As Double
            If IsPerspective Then
                'Prospettiva semplice
                Dim dx = wx - CameraX
                Dim dy = wy - CameraY
                Dim dz = wz - CameraZ
                Dim vz = dx * _fwdX + dy * _fwdY + dz * _fwdZ
                Dim vx = dx * _rightX + dy * _rightY + dz * _rightZ
                Dim vy = dx * _upX + dy * _upY + dz * _upZ
                ' Points behind or very near the camera are not discarded; they project as if at
                ' depth 1, enlarged by the focal length.
                If vz < MinPerspectiveDepth Then vz = MinPerspectiveDepth
                px = vx * _focalLength / vz * Scale3D
                py = vy * _focalLength / vz * Scale3D
                Return New PointF(CSng(px), CSng(py))
            End If
            'Ortogonale
            Dim rx = wx * _cosAz - wy * _sinAz
            Dim ey = wx * _sinAz + wy * _cosAz
            px = rx : py = ey * _sinEl + wz * _cosEl
            Return New PointF(CSng(px * Scale3D), CSng(py * Scale3D))
        End Function

        ''' <summary>
        ''' Proietta un punto world 3d sul piano
        ''' e poi sullo schermo in pixel attraverso il viewport.
        ''' </summary>
        ''' <returns>Punto in coordinate schermo.</returns>
        Public Function Project(ByVal wx As Double, ByVal wy As Double,
                                ByVal wz As Double, ByVal vp As Viewport) As PointF
            Dim p2 = ProjectToPlane(wx, wy, wz)
            ' The plane point is treated as 2D world coordinates, so the 2D viewport's pan and
            ' zoom apply on top of Scale3D.
            Return vp.WorldToScreen(CDbl(p2.X), CDbl(p2.Y))
        End Function

        ''' <summary>Disegna una linea tra due punti 3d proiettati.</summary>
        Public Sub DrawLine3D(ByVal g As Graphics, ByVal vp As Viewport, ByVal pen As Pen, _
                                   ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double, _
                                   ByVal x2 As Double, ByVal y2 As Double, ByVal z2 As Double)
            Dim a = Project(x1, y1, z1, vp)
            Dim b = Project(x2, y2, z2, vp)
            ' No clipping: endpoints far off screen are passed to GDI+ as they are.
            g.DrawLine(pen, a, b)
        End Sub

        '''<summary>Campiona una circonferenza 3d in "segments" segmenti e la connette.</summary>
        Public Sub DrawCircle3D(ByVal g As Graphics, ByVal vp As Viewport, ByVal pen As Pen, _
                                ByVal cx As Double, ByVal cy As Double, ByVal cz As Double, _
                                ByVal radius As Double, ByVal normalAxis As Char, ByVal segments As Integer)
            ' Segments + 1 points, the last equal to the first, close the loop. Segments must be
            ' at least 1: with 0 the angle is 0/0 and a single point reaches DrawLines, which
            ' rejects it.
            Dim pts(segments) As PointF
            For i As Integer = 0 To segments
                Dim a As Double = 2.0 * Math.PI * i / segments
                Dim x1, y1, z1 As Double
                ' Case-sensitive: "X" draws in the YZ plane, "Z" in the XY plane, and anything
                ' else, "Y" included, in the XZ plane.
                Select Case normalAxis
                    Case "X"c
                        x1 = cx : y1 = cy + radius * Math.Cos(a) : z1 = cz + radius * Math.Sin(a)
                    Case "Z"c
                        x1 = cx + radius * Math.Cos(a) : y1 = cy + radius * Math.Sin(a) : z1 = cz
                    Case Else
                        x1 = cx + radius * Math.Cos(a) : y1 = cy : z1 = cz + radius * Math.Sin(a)
                End Select
                pts(i) = Project(x1, y1, z1, vp)
            Next
            g.DrawLines(pen, pts)
        End Sub

    End Class

End Namespace
