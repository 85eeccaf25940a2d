' Builds a narrow strip of grouped tool buttons on the form's right edge, where each group is a
' square header button that opens a hover flyout of sub-buttons to its left. SetupRightPanel
' creates the strip, calls AddPanelGroup once per group and adds two separator panels between
' them, then puts the canvas in a fill-docked host panel and hooks Resize to PositionRightPanel.
' AddPanelGroup appends each group to _panelGroups, and ReflowPanelGroups lays out headers and
' separators purely by list index, so the order of groups and separators in SetupRightPanel must
' match its separator indices. OpenGroupFlyout closes every other group's flyout before showing
' one, and icons are read from files beside the executable.
Imports MiniCAD.Commands
Imports MiniCAD.Entities
Imports MiniCAD.Drawing
Imports MiniCAD.Localization

Namespace MiniCAD.Forms
    Partial Public Class MainForm
        Inherits Form

        ' Each group is displayed as: a square header button + FlyoutPanel (on hover)

        ' ═══ Right panel components ═══════════════════════════════════════
        ' Separators between groups in the right panel

        ' ─── Colors of group headers and flyout buttons ──────────────────────

        ''' <summary>Fill a ToolStripButton with an icon from Resources/AcadSelector/.</summary>
        Private Shared Sub ApplyBtnIcon(btn As ToolStripButton, fileName As String)
            ' When no icon can be loaded the button is left untouched, so it keeps its text
            ' caption and display style.
            Dim img = LoadResourceIcon(fileName)
            If img IsNot Nothing Then
                btn.Image = img
                ' The text is cleared together with switching to Image-only display so that only
                ' the icon is shown.
                btn.Text = ""
                btn.DisplayStyle = ToolStripItemDisplayStyle.Image
                ' SizeToFit scales the 32x32 bitmap to the strip's image size rather than drawing
                ' it at full size.
                btn.ImageScaling = ToolStripItemImageScaling.SizeToFit
            End If
        End Sub

        ''' <summary>Loads an icon as a 32x32 Image from the Resources/AcadSelector/ folder.</summary>
        Private Shared Function LoadResourceIcon(fileName As String) As Image
            Try
                ' The path is built from the application base directory, not the current working
                ' directory, e.g. baseDir\Resources\AcadSelector\fileName.
                Dim baseDir = AppDomain.CurrentDomain.BaseDirectory
                Dim fullPath = IO.Path.Combine(baseDir, "Resources", "AcadSelector", fileName)
                If IO.File.Exists(fullPath) Then
                    ' Asking for 32x32 makes the Icon pick the closest image in the file; ToBitmap
                    ' produces a separate Bitmap, so the Icon can be disposed by Using while the
                    ' returned image stays usable.
                    Using icon = New Icon(fullPath, 32, 32)
                        Return icon.ToBitmap()
                    End Using
                End If
            Catch
            End Try
            ' Any failure, including a missing file or one that is not a valid icon, ends here
            ' with Nothing, which callers treat as "no icon".
            Return Nothing
        End Function

        Private Sub SetupRightPanel()
            ' The 76 px width matches the flyout width used in AddPanelGroup; Dock=Right is
            ' replaced by manual positioning later in this method.
            _rightPanel = New Panel() With {
                .Width = 76,
                .Dock = DockStyle.Right,
                .BackColor = Color.FromArgb(40, 40, 55),
                .AutoScroll = True
            }

            ' ─── Selection group ───────────────────────────────────────────
            AddPanelGroup("Selezione", Loc.T("MainForm_Panel_GroupEdit"),
                New SubBtnDef() {
                    New SubBtnDef("Cancella", "Cancella", Loc.T("MainForm_Panel_EraseCaption"), Sub() OnErase(Me, EventArgs.Empty)),
                    New SubBtnDef("Sposta", "Sposta", Loc.T("MainForm_Panel_MoveCaption"), Sub() OnMoveSelected(Me, EventArgs.Empty)),
                    New SubBtnDef("Copia", "Copia", Loc.T("MainForm_Panel_CopyCaption"), Sub() OnCopySelected(Me, EventArgs.Empty)),
                    New SubBtnDef("Ruota", "Ruota", Loc.T("MainForm_Panel_RotateCaption"), Sub() OnRotateSelected(Me, EventArgs.Empty)),
                    New SubBtnDef("Scala", "Scala", Loc.T("MainForm_Panel_ScaleCaption"), Sub() OnScaleSelected(Me, EventArgs.Empty)),
                    New SubBtnDef("Stira", "Stira", Loc.T("MainForm_Panel_StretchCaption"), Sub() OnStretchSelected(Me, EventArgs.Empty)),
                    New SubBtnDef("Specchia", "Specchia", Loc.T("MainForm_Panel_MirrorCaption"), Sub() OnMirrorSelected(Me, EventArgs.Empty)),
                    New SubBtnDef("Offset", "Offset", Loc.T("MainForm_Panel_OffsetCaption"), Sub() OnOffsetSelected(Me, EventArgs.Empty)),
                    New SubBtnDef("Raccordo", "Raccordo", Loc.T("MainForm_Panel_FilletCaption"), Sub() StartCommand(New FilletCommand(_canvas)))
                })

            ' ─── View (Occhio) group ───────────────────────────────────────────────
            AddPanelGroup("OcchioVista", Loc.T("MainForm_Panel_GroupView"),
                New SubBtnDef() {
                    New SubBtnDef("Pan", "Pan", Loc.T("MainForm_Panel_PanCaption"), Sub() StartCommand(New PanCommand(_canvas))),
                    New SubBtnDef("ZoomW", "ZoomWindow", Loc.T("MainForm_Panel_ZoomWindowCaption"), Sub() StartCommand(New ZoomWindowCommand(_canvas))),
                    New SubBtnDef("ZoomAll", "ZoomFit", Loc.T("MainForm_Panel_ZoomAllCaption"), Sub() OnZoomFit(Me, EventArgs.Empty)),
                    New SubBtnDef("ZoomIn", "ZoomIn", Loc.T("MainForm_Panel_ZoomInCaption"), Sub() OnZoomIn(Me, EventArgs.Empty)),
                    New SubBtnDef("ZoomOut", "ZoomOut", Loc.T("MainForm_Panel_ZoomOutCaption"), Sub() OnZoomOut(Me, EventArgs.Empty))
                })

            ' ─── Visual separator between the edit/view groups and the structure/block groups ───
            Dim sepView As New Panel() With {
                .Height = 7,
                .BackColor = Color.FromArgb(180, 180, 190),
                .BorderStyle = BorderStyle.None
            }
            ' The separator is added here but only positioned by ReflowPanelGroups, which picks
            ' separators by their order in _groupSeparators.
            _rightPanel.Controls.Add(sepView)
            ' As the first entry in _groupSeparators, it is placed by ReflowPanelGroups before the
            ' group at index 2, the structures group.
            _groupSeparators.Add(sepView)

            ' ─── Structural elements group (Muri, Porte, Finestre) ─────────
            AddPanelGroup("Strutture", Loc.T("MainForm_Panel_GroupStructures"),
                New SubBtnDef() {
                    New SubBtnDef("Muro", "Muro", Loc.T("MainForm_Panel_WallCaption"), Sub() StartRepeatable(Function() MakeWallCommand())),
                    New SubBtnDef("Porta1", "Porta1", Loc.T("MainForm_Panel_Door1Caption"), Sub() StartRepeatable(Function() New DrawDoorCommand(_canvas, DoorType.SingleLeaf))),
                    New SubBtnDef("Porta2", "Porta2", Loc.T("MainForm_Panel_Door2Caption"), Sub() StartRepeatable(Function() New DrawDoorCommand(_canvas, DoorType.DoubleLeaf))),
                    New SubBtnDef("Finestra", "Finestra", Loc.T("MainForm_Panel_WindowCaption"), Sub() StartRepeatable(Function() New DrawWindowCommand(_canvas)))
                })

            ' ─── Block group ──
            AddPanelGroup("Blocchi", Loc.T("MainForm_Panel_GroupBlocks"),
                New SubBtnDef() {
                    New SubBtnDef("CreaBlk", "CreaBlocco", Loc.T("MainForm_Panel_CreateBlockCaption"), Sub() OnCreateBlock(Me, EventArgs.Empty)),
                    New SubBtnDef("InserBlk", "InserisciBlocco", Loc.T("MainForm_Panel_InsertBlockCaption"), Sub() OnInsertBlock(Me, EventArgs.Empty)),
                    New SubBtnDef("InserDwg", "Apri", Loc.T("MainForm_Panel_ImportDwgBlockCaption"), Sub() OnImportDwgAsBlock(Me, EventArgs.Empty)),
                    New SubBtnDef("EsplodiBlk", "EsplodiBlocco", Loc.T("MainForm_Panel_ExplodeBlockCaption"), Sub() OnExplodeBlock(Me, EventArgs.Empty))
                })

            ' ─── Separator between block group and Cubo3D group ──
            Dim sepBlockCube As New Panel() With {
                .Height = 7,
                .BackColor = Color.FromArgb(180, 180, 190),
                .BorderStyle = BorderStyle.None
            }
            _rightPanel.Controls.Add(sepBlockCube)
            ' As the second entry in _groupSeparators, it is placed before the group at index 4,
            ' the 3D object group.
            _groupSeparators.Add(sepBlockCube)

            ' ─── 3D Object group ──────────────────────────────────────────────
            AddPanelGroup("Cubo3D", Loc.T("MainForm_Panel_Group3DObjects"),
                New SubBtnDef() {
                    New SubBtnDef("Box3D", "Cubo3D", Loc.T("MainForm_Panel_Box3DCaption"), Sub() StartRepeatable(Function() New DrawBox3DCommand(_canvas))),
                    New SubBtnDef("Sphere3D", "Sfera3D", Loc.T("MainForm_Panel_SphereCaption"), Sub() StartRepeatable(Function() New DrawSphere3DCommand(_canvas))),
                    New SubBtnDef("Cyl3D", "Cilindro3D", Loc.T("MainForm_Panel_CylinderCaption"), Sub() StartRepeatable(Function() New DrawCylinder3DCommand(_canvas))),
                    New SubBtnDef("Cone3D", "Cono3D", Loc.T("MainForm_Panel_ConeCaption"), Sub() StartRepeatable(Function() New DrawCone3DCommand(_canvas)))
                })

            ' ─── 3D Axes / View group ─────────────────────────────────
            AddPanelGroup("Assi3D", Loc.T("MainForm_Panel_Group3DView"),
                New SubBtnDef() {
                    New SubBtnDef("V3DOrbit", "Orbita3D", Loc.T("MainForm_Panel_FreeOrbitCaption"), Sub() StartCommand(New OrbitCommand(_canvas))),
                    New SubBtnDef("V3DIsoNE", "IsoNE", Loc.T("MainForm_Panel_IsoNECaption"), Sub() OnSet3DMode(View3DMode.Isometric)),
                    New SubBtnDef("V3DIsoNW", "IsoNW", Loc.T("MainForm_Panel_IsoNWCaption"), Sub() OnSet3DMode(View3DMode.IsoNW)),
                    New SubBtnDef("V3DIsoSW", "IsoSW", Loc.T("MainForm_Panel_IsoSWCaption"), Sub() OnSet3DMode(View3DMode.IsoSW)),
                    New SubBtnDef("V3DIsoSE", "IsoSE", Loc.T("MainForm_Panel_IsoSECaption"), Sub() OnSet3DMode(View3DMode.IsoSE)),
                    New SubBtnDef("V3DTop", "ViewAxis", Loc.T("MainForm_Panel_ViewTopCaption"), Sub() OnSet3DMode(View3DMode.Top)),
                    New SubBtnDef("V3DBottom", "ViewAxis", Loc.T("MainForm_Panel_ViewBottomCaption"), Sub() OnSet3DMode(View3DMode.Bottom)),
                    New SubBtnDef("V3DFront", "ViewFront", Loc.T("MainForm_Panel_ViewFrontCaption"), Sub() OnSet3DMode(View3DMode.Front)),
                    New SubBtnDef("V3DBack", "ViewFront", Loc.T("MainForm_Panel_ViewBackCaption"), Sub() OnSet3DMode(View3DMode.Back)),
                    New SubBtnDef("V3DSideR", "ViewSide", Loc.T("MainForm_Panel_ViewSideRightCaption"), Sub() OnSet3DMode(View3DMode.Side)),
                    New SubBtnDef("V3DSideL", "ViewSide", Loc.T("MainForm_Panel_ViewSideLeftCaption"), Sub() OnSet3DMode(View3DMode.Left)),
                    New SubBtnDef("V3DWireframe", "Cubo3D", Loc.T("MainForm_Panel_WireframeCaption"), Sub() OnSetRenderMode(RenderMode3D.Wireframe)),
                    New SubBtnDef("V3DHiddenLine", "RenderHidden", Loc.T("MainForm_Panel_HiddenLineCaption"), Sub() OnSetRenderMode(RenderMode3D.HiddenLine)),
                    New SubBtnDef("V3DRendered", "RenderSolid", Loc.T("MainForm_Panel_RenderingCaption"), Sub() OnSetRenderMode(RenderMode3D.Rendered)),
                    New SubBtnDef("V3DMaterial", "Materiale", Loc.T("MainForm_Panel_MaterialCaption"), Sub() OnAssignMaterial(Me, EventArgs.Empty))
                })

            ' The right panel is positioned manually in PositionRightPanel
            _rightPanel.Dock = DockStyle.None

            ' The right panel is added to the form itself, not to the canvas host, so it can
            ' overlap the canvas area at its manually set location.
            Me.Controls.Add(_rightPanel)

            ' Fill with Fill dock the canvas dedicated panel
            Dim canvasPanel As New Panel() With {.Dock = DockStyle.Fill}
            canvasPanel.Controls.Add(_canvas)
            Me.Controls.Add(canvasPanel)
            ' Sending the canvas host to the back keeps the manually placed right panel and the
            ' flyout panels drawn above it where they overlap.
            canvasPanel.SendToBack()

            ' Position and height are recomputed on every form resize, because the panel is no
            ' longer docked.
            AddHandler Me.Resize, AddressOf PositionRightPanel

            ' ─── Position the group headers and separators ─────────
            ReflowPanelGroups()
        End Sub

        Private Sub PositionRightPanel(sender As Object, e As EventArgs)
            ' Nothing is done until the menu strip exists, since the panel's top edge is taken
            ' from its bottom.
            If _rightPanel IsNot Nothing AndAlso _menuStrip IsNot Nothing Then
                Dim top As Integer = _menuStrip.Bottom
                Dim bottom As Integer = ClientSize.Height
                ' A hidden status bar reserves no space, so the panel then reaches the bottom of
                ' the client area.
                If _statusBar IsNot Nothing AndAlso _statusBar.Visible Then
                    bottom -= _statusBar.Height
                End If
                ' Example: a client area of 1200x800, menu bottom 24 and a visible 22 px status
                ' bar give location (1124, 24) and height 754.
                _rightPanel.Location = New Point(ClientSize.Width - _rightPanel.Width, top)
                ' Math.Max keeps the height at zero instead of negative when the window is shorter
                ' than the menu strip.
                _rightPanel.Height = Math.Max(0, bottom - top)
            End If
        End Sub
        ''' <summary>
        ''' Add a PanelGroup to the right panel:
        '''   - creates a SquareFlyoutButton as header
        '''   - creates a HoverFlyout holding the group's buttons
        '''   - connects the buttons to the HoverFlyout
        ''' </summary>
        Private Sub AddPanelGroup(headerIconKey As String, headerCaption As String, items As SubBtnDef())
            Dim grp As New PanelGroup() With {.Title = headerCaption}

            ' Header button
            grp.Header = New SquareFlyoutButton() With {
                .IconKey = headerIconKey,
                .Caption = headerCaption,
                .Size = New Size(SquareBtnSize, SquareBtnSize),
                .BackColor = HeaderBackColor,
                .ForeColor = HeaderForeColor,
                .Font = New Font("Segoe UI", 6.75F, FontStyle.Bold),
                .OuterBorderColor = HeaderOuterBorderColor,
                .InnerBorderColor = HeaderInnerBorderColor
            }
            ' The header is given no location here; ReflowPanelGroups places it once all groups
            ' exist.
            _rightPanel.Controls.Add(grp.Header)

            ' HoverFlyout with a 76px wide panel
            Dim hf As New HoverFlyout(76, Color.FromArgb(40, 40, 55))
            grp.Flyout = hf
            ' The flyout panel belongs to the form, not to the 76 px strip, so it can be shown
            ' over the canvas to the left of the strip.
            Me.Controls.Add(hf.Panel)

            ' Sub-buttons start 8 px below the flyout's top edge.
            Dim mainFlyBtnY As Integer = 8

            For Each item As SubBtnDef In items
                ' A local copy of the loop item is what the click lambda captures.
                Dim captured = item

                ' Flyout button
                Dim subBtn As New SquareFlyoutButton() With {
                    .Name = item.Name,
                    .IconKey = item.IconKey,
                    .Caption = item.Caption,
                    .Size = New Size(SquareBtnSize, SquareBtnSize),
                    .Location = New Point(8, mainFlyBtnY),
                    .BackColor = FlyoutButtonColor,
                    .ForeColor = Color.White,
                    .Font = New Font("Segoe UI", 7.5F, FontStyle.Bold),
                    .OuterBorderColor = FlyoutOuterBorderColor,
                    .InnerBorderColor = FlyoutInnerBorderColor
                }

                AddHandler subBtn.Click, Sub(s, e)
                                             ' The flyout is closed before the action runs, so any
                                             ' command or dialog it starts begins with the flyout
                                             ' hidden.
                                             hf.Close()
                                             captured.Action.Invoke()
                                         End Sub
                ' Entering a child button fires MouseLeave on the flyout panel, so the pending
                ' hide is cancelled here to keep the flyout open.
                AddHandler subBtn.MouseEnter, Sub(s, e) hf.CancelHide()
                AddHandler subBtn.MouseLeave, Sub(s, e) hf.ArmHide()

                hf.Panel.Controls.Add(subBtn)
                grp.SubButtons.Add(subBtn)
                ' Each button advances the position by its size plus a 6 px gap.
                mainFlyBtnY += SquareBtnSize + 6
            Next

            ' The last gap is removed and 8 px of bottom padding added; with four buttons of size
            ' S the height is 8 + 4S + 3*6 + 8 = 4S + 34, and with no buttons it is 10.
            hf.TargetHeight = mainFlyBtnY - 6 + 8

            ' ── Hover on header: expand flyout ─────────────────
            AddHandler grp.Header.MouseEnter, Sub(s, e) OpenGroupFlyout(grp)
            ' Leaving the header only arms the hide, so a pointer crossing the 4 px gap into the
            ' flyout can cancel it through the panel's MouseEnter.
            AddHandler grp.Header.MouseLeave, Sub(s, e) hf.ArmHide()

            ' ── Hover on flyout panel: keeps it open ────────────────────
            AddHandler hf.Panel.MouseEnter, Sub(s, e) hf.CancelHide()
            AddHandler hf.Panel.MouseLeave, Sub(s, e) hf.ArmHide()

            ' The position of the group in _panelGroups follows the order of AddPanelGroup calls,
            ' which ReflowPanelGroups relies on for separator placement.
            _panelGroups.Add(grp)

        End Sub

        ''' <summary>Open the flyout of grp, closing all the others.</summary>
        Private Sub OpenGroupFlyout(grp As PanelGroup)
            ' ─── Close all the others
            For Each g In _panelGroups
                ' Every other group's flyout is closed, so hovering a new header switches flyouts
                ' rather than stacking them.
                If g IsNot grp Then g.Flyout.Close()
            Next

            ' ─── Flyout on the left ────────────────────────────────
            ' Place the flyout panel to the left of the header button,
            ' aligned vertically to the top of the button (clamped to the window)
            Dim hdrScreen = grp.Header.PointToScreen(Point.Empty)
            ' The header origin is converted to form client coordinates because the flyout panel
            ' is a child of the form.
            Dim hdrInClient = Me.PointToClient(hdrScreen)
            ' The flyout's right edge sits 4 px left of the header's left edge.
            Dim flyX = hdrInClient.X - grp.Flyout.Panel.Width - 4
            Dim flyY = hdrInClient.Y
            Dim maxY = Me.ClientSize.Height - grp.Flyout.TargetHeight - 4
            ' Example: client height 600 and TargetHeight 300 give maxY 296, so a header at Y 450
            ' opens the flyout at 296; if TargetHeight exceeds the window, maxY goes negative and
            ' the flyout top is held at 4.
            flyY = Math.Max(4, Math.Min(flyY, Math.Max(4, maxY)))
            ' The flyout is kept at least 4 px from the form's left edge, even if it then overlaps
            ' the header.
            flyX = Math.Max(4, flyX)

            grp.Flyout.Open(flyX, flyY)
        End Sub

        ''' <summary>Reposition all header buttons, with separators before the groups at index 2 and 4.</summary>
        Private Sub ReflowPanelGroups()
            ' Positions (0-based index) where separators are inserted BEFORE the group.
            Dim separatorAfterIndex As Integer() = {2, 4}
            ' sepIdx advances only when a separator is placed, so the index array must be in
            ' ascending order.
            Dim sepIdx As Integer = 0
            Dim currentY As Integer = 8   ' The first group starts without a block separator

            For groupIdx As Integer = 0 To _panelGroups.Count - 1
                Dim grp = _panelGroups(groupIdx)

                ' Position the separator if necessary
                If sepIdx < separatorAfterIndex.Length AndAlso groupIdx = separatorAfterIndex(sepIdx) AndAlso sepIdx < _groupSeparators.Count Then
                    Dim sep = _groupSeparators(sepIdx)
                    sep.Location = New Point(8, currentY)
                    ' The separator spans the panel's client width minus 8 px margins on each
                    ' side.
                    sep.Width = _rightPanel.ClientSize.Width - 16
                    ' Space taken by a separator is its 7 px height plus a 6 px gap.
                    currentY += 7 + 6
                    sepIdx += 1
                End If

                grp.Header.Location = New Point(8, currentY)
                ' Example with header size S: groups 0 and 1 sit at 8 and S + 20, the first
                ' separator at 2S + 32, and group 2 at 2S + 45.
                currentY += SquareBtnSize + 12
            Next

            ' The panel is repainted after headers and separators have moved.
            _rightPanel.Invalidate()
        End Sub

    End Class

End Namespace
