Imports System.Drawing
Imports System.Windows.Forms
Imports MiniCAD.Drawing
Imports MiniCAD.Entities

Namespace MiniCAD.Commands
''' <summary>
''' Cancella le entità passate tramite SelectCommand, poi termina.
''' Auto-termina nel metodo Activate().
''' </summary>
Public Class EraseCommand
    Inherits CommandBase

    ''' <summary>
    ''' This is the caller's list itself. Activate appends counterparts to it and then clears it.
    ''' </summary>
    Private _toErase As List(Of EntityBase)

    Public Sub New(canvas As DrawingCanvas, selected As List(Of EntityBase))
        MyBase.New(canvas)
        _toErase = selected
    End Sub

    Public Overrides Sub Activate()
        MyBase.Activate()
        ' An empty or missing selection only shows a prompt and ends the command.
        If _toErase Is Nothing OrElse _toErase.Count = 0 Then
            SetPrompt("CANCELLA: Nessun oggetto selezionato")
            Finish() : Return
        End If

        ' Auto-estensione 3D: se si cancella un BlockReference di piano,
        ' estendi al counterpart sull'altro piano.
        ' I wire di proiezione non hanno counterpart e non vengono estesi.
        Dim companions As New List(Of EntityBase)()
        For Each ent In _toErase
            Dim selBr = TryCast(ent, BlockReference)
            ' Blocks on the 3D-WIRE layer (case-insensitive) are erased without looking for a
            ' counterpart.
            If selBr IsNot Nothing AndAlso Not String.Equals(selBr.Layer, "3D-WIRE", StringComparison.OrdinalIgnoreCase) Then
                Dim pBr = Populate3DBlocksCommand.FindCounterpart(Document, selBr)
                ' Each counterpart is added once, and never if it is already being erased.
                If pBr IsNot Nothing AndAlso Not _toErase.Contains(pBr) AndAlso Not companions.Contains(pBr) Then
                    companions.Add(pBr)
                End If
            End If
        Next
        ' Counterparts are appended after the loop, because adding to a list during For Each over
        ' it throws.
        _toErase.AddRange(companions)

        ' Rimuovi tutto in un colpo solo.
        Document.RemoveEntities(_toErase)
        For Each ent In _toErase
            ent.IsSelected = False
        Next
        ' This also empties the caller's selection list, since it is the same object.
        _toErase.Clear()
        _canvas.Invalidate()
        Finish()
    End Sub

    Public Overrides Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF)
    End Sub

    Public Overrides Sub OnMouseMove(e As MouseEventArgs, worldPt As PointF)
    End Sub

    Public Overrides Sub OnMouseUp(e As MouseEventArgs, worldPt As PointF)
    End Sub

End Class
End Namespace
