' Shows a rendered perspective bitmap and lets the user switch the rendering mode or save the
' image. The toggle button asks the caller-supplied render function for a new bitmap in the other
' mode. It swaps that bitmap into the PictureBox, disposes the previous one and relabels itself.
' Saving writes whatever image is currently shown, in a format picked from the file extension.
' `_materialsOn` records which mode the displayed image uses and changes only after a render
' succeeds.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.IO
Imports MiniCAD.Localization

Namespace MiniCAD.Forms
    ''' <summary>
    '''   Window to display the PNG with the drawing's 3D perspective.
    '''   Buttons at the bottom: "Save image..." opens a Save dialog and writes
    '''   the bitmap to the chosen file (extension drives the format), the
    '''   materials button switches the rendering mode, "Close" closes the window.
    ''' </summary>
    Friend Class PerspectiveResultForm
        Inherits Form

        Private _pic As PictureBox
        Private _btnMaterials As Button
        ' Function that rebuilds the image with the chosen rendering mode
        ' (False = hidden lines, True = materials + lighting) for the given camera.
        Private ReadOnly _renderFunc As Func(Of Boolean, Bitmap)
        ''' <summary>
        ''' Starts False, so the initial image is treated as the hidden-lines rendering.
        ''' </summary>
        Private _materialsOn As Boolean = False

        Public Sub New(initialImage As Bitmap, renderFunc As Func(Of Boolean, Bitmap))
            _renderFunc = renderFunc
            Text = Loc.T("PerspectiveResultForm_Title")
            ' The control positions below are computed from ClientSize after this Size is applied.
            ' Their anchors then keep them in place as the window resizes.
            Size = New Size(900, 760)
            MinimumSize = New Size(400, 340)
            StartPosition = FormStartPosition.CenterParent
            BackColor = Color.FromArgb(40, 40, 55)

            _pic = New PictureBox() With {
                .Location = New Point(8, 8),
                .Size = New Size(ClientSize.Width - 16, ClientSize.Height - 56),
                .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right,
                .BackColor = Color.FromArgb(30, 30, 40),
                .BorderStyle = BorderStyle.FixedSingle,
                .SizeMode = PictureBoxSizeMode.Zoom,
                .Image = initialImage
            }
            Controls.Add(_pic)

            Dim btnSave = New Button() With {
                .Text = Loc.T("PerspectiveResultForm_Btn_SaveImage"),
                .Size = New Size(160, 32),
                .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left,
                .Location = New Point(8, ClientSize.Height - 40),
                .FlatStyle = FlatStyle.Flat,
                .BackColor = Color.FromArgb(55, 55, 72),
                .ForeColor = Color.White
            }
            AddHandler btnSave.Click, AddressOf OnSaveImage
            Controls.Add(btnSave)

            _btnMaterials = New Button() With {
                .Text = Loc.T("PerspectiveResultForm_Btn_Materials"),
                .Size = New Size(160, 32),
                .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left,
                .Location = New Point(176, ClientSize.Height - 40),
                .FlatStyle = FlatStyle.Flat,
                .BackColor = Color.FromArgb(55, 55, 72),
                .ForeColor = Color.White
            }
            AddHandler _btnMaterials.Click, AddressOf OnToggleMaterials
            Controls.Add(_btnMaterials)

            Dim btnClose = New Button() With {
                .Text = Loc.T("Common_Close"),
                .Size = New Size(90, 32),
                .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right,
                .Location = New Point(ClientSize.Width - 98, ClientSize.Height - 40),
                .DialogResult = DialogResult.OK,
                .FlatStyle = FlatStyle.Flat,
                .BackColor = Color.FromArgb(55, 55, 72),
                .ForeColor = Color.LightGray
            }
            ' The Close button is the CancelButton, so Esc also closes the window. Its OK
            ' DialogResult ends a modal display.
            CancelButton = btnClose
            Controls.Add(btnClose)
        End Sub

        Private Sub OnToggleMaterials(sender As Object, e As EventArgs)
            ' The target mode is computed but not stored yet, so a failed render leaves the state
            ' and the button text matching the picture.
            Dim nextMat = Not _materialsOn
            Dim newImg As Bitmap
            Try
                Cursor = Cursors.WaitCursor
                UseWaitCursor = True
                ' On failure the Catch returns before any state changes, while Finally still
                ' restores the cursor.
                newImg = _renderFunc(nextMat)
            Catch ex As Exception
                MessageBox.Show(Loc.T("PerspectiveResultForm_Msg_RegenFailed", ex.Message),
                                Loc.T("PerspectiveResultForm_Title"),
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            Finally
                Cursor = Cursors.Default
                UseWaitCursor = False
            End Try
            _materialsOn = nextMat
            ' The new image is assigned before the old one is disposed, so the PictureBox never
            ' holds a disposed bitmap. The first toggle disposes the bitmap passed to the
            ' constructor, so the form owns it from then on.
            Dim old = _pic.Image
            _pic.Image = newImg
            If old IsNot Nothing Then old.Dispose()
            ' The label names the mode the next click will switch to.
            _btnMaterials.Text = If(_materialsOn, Loc.T("PerspectiveResultForm_Btn_HiddenLines"), Loc.T("PerspectiveResultForm_Btn_Materials"))
        End Sub

        Private Sub OnSaveImage(sender As Object, e As EventArgs)
            Using dlg = New SaveFileDialog() With {
                .Title = Loc.T("PerspectiveResultForm_SaveDlg_Title"),
                .Filter = Loc.T("PerspectiveResultForm_SaveDlg_Filter"),
                .FilterIndex = 1,
                .DefaultExt = "png",
                .FileName = "prospettiva"
            }
                If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
                ' The extension is lowercased before matching. For example, "view.JPG" becomes
                ' ".jpg" and is saved as JPEG. Any other or missing extension falls back to PNG,
                ' whichever filter was selected.
                Dim ext = Path.GetExtension(dlg.FileName).ToLowerInvariant()
                Dim fmt As System.Drawing.Imaging.ImageFormat
                Select Case ext
                    Case ".jpg", ".jpeg" : fmt = System.Drawing.Imaging.ImageFormat.Jpeg
                    Case ".tif", ".tiff" : fmt = System.Drawing.Imaging.ImageFormat.Tiff
                    Case ".bmp" : fmt = System.Drawing.Imaging.ImageFormat.Bmp
                    Case Else : fmt = System.Drawing.Imaging.ImageFormat.Png
                End Select
                Try
                    ' A write failure is reported as a warning, and the window stays open.
                    _pic.Image.Save(dlg.FileName, fmt)
                Catch ex As Exception
                    MessageBox.Show(Loc.T("PerspectiveResultForm_Msg_SaveFailed", ex.Message),
                                    Loc.T("PerspectiveResultForm_Title"),
                                    MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End Try
            End Using
        End Sub
    End Class
End Namespace
