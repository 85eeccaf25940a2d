' Places text. The first left click records the insertion point and at once opens a modal
' TextInputDialog from AskForText. On OK the dialog's values create a TextEntity at that point; on
' cancel nothing is created. The height, font name, bold, italic and color accepted in the dialog
' are kept in fields and offered as defaults next time, while the layer starts from the document's
' current layer on every call. Either way the command goes back to waiting for a new insertion
' point, and right click cancels.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports MiniCAD.Drawing
Imports MiniCAD.Entities

Namespace MiniCAD.Commands

    ''' <summary>
    ''' Draws a text entity
    ''' </summary>
    Public Class DrawTextCommand
        Inherits CommandBase

        ' 0 = waiting for insert point, 1 = in process of adding text
        Private _state As Integer = 0
        Private _insertPt As PointF
        ''' <summary>
        ''' Default height until a dialog is accepted; afterwards it holds the last accepted height.
        ''' </summary>
        Private _height As Double = 300.0
        Private _currentPt As PointF

        ' Stato memorizzato per la sessione corrente
        Private _fontName As String = "Arial"
        Private _bold As Boolean = False
        Private _italic As Boolean = False
        ''' <summary>
        ''' Stays Nothing until the first OK, so until then the dialog starts with the document's
        ''' current color.
        ''' </summary>
        Private _color As Color? = Nothing

        Public Sub New(ByVal canvas As Drawing.DrawingCanvas)
            MyBase.New(canvas)
        End Sub

        Public Overrides Sub Activate()
            MyBase.Activate()
            _state = 0
            SetPrompt(Localization.Loc.T("DrawTextCommand_Prompt_InsertPoint"))
        End Sub

        Public Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs, ByVal worldPt As PointF)
            If e.Button = MouseButtons.Left Then
                If Me._state = 0 Then
                    ' First click - set insert point
                    Me._insertPt = worldPt
                    Me._state = 1
                    ' This prompt shows only while the dialog is open; AskForText replaces it when
                    ' the dialog closes.
                    SetPrompt(Localization.Loc.T("DrawTextCommand_Prompt_Height", _height.ToString("F2")))

                    ' Show text input dialog
                    AskForText()
                End If
            ElseIf e.Button = MouseButtons.Right Then
                Cancel()
            End If
        End Sub

        Private Sub AskForText()
            Dim col As Color = If(Me._color.HasValue, Me._color.Value, Document.CurrentColor)
            Using dlg As New TextInputDialog(Me._height, Document.Units, Me._fontName, Me._bold, Me._italic, col, Document.Layers, Document.CurrentLayer)
                ' ShowDialog is modal with the canvas as owner, so this mouse handler resumes only
                ' after the dialog closes.
                If dlg.ShowDialog(Me._canvas) = DialogResult.OK Then
                    Me._height = dlg.TextHeight
                    Me._fontName = dlg.FontName
                    Me._bold = dlg.IsBold
                    Me._italic = dlg.IsItalic
                    Me._color = dlg.TextColor

                    ' Create text entity
                    Dim entity As New TextEntity(Me._insertPt, dlg.TextValue, dlg.TextHeight)
                    ' The layer is the one picked in the dialog rather than Document.CurrentLayer,
                    ' and it is not remembered for the next text.
                    entity.Layer = dlg.SelectedLayer
                    entity.EntityColor = dlg.TextColor
                    entity.FontName = dlg.FontName
                    entity.Bold = dlg.IsBold
                    entity.Italic = dlg.IsItalic
                    Document.AddEntity(entity)
                    Me._canvas.Invalidate()
                End If
            End Using

            ' Reset command state for next text
            Me._state = 0
            SetPrompt(Localization.Loc.T("DrawTextCommand_Prompt_InsertPoint"))
        End Sub

        Public Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs, ByVal worldPt As PointF)
            ' The pointer position is tracked, but DrawPreview draws nothing for this command.
            Me._currentPt = worldPt
        End Sub

        Public Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs, ByVal worldPt As PointF)
        End Sub

        Public Overrides Sub DrawPreview(ByVal g As System.Drawing.Graphics, ByVal vp As Drawing.Viewport)
            ' No preview needed during dialog
        End Sub

    End Class

End Namespace
