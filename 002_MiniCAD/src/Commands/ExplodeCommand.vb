Imports System.Drawing
Imports System.Windows.Forms
Imports MiniCAD.Drawing
Imports MiniCAD.Entities

Namespace MiniCAD.Commands
''' <summary>
''' Esplode fisicamente ogni BlockReference del selection set in un gruppo
''' di entità vettoriali. La BlockReference viene rimossa dal disegno; al suo
''' posto viene aggiunto il gruppo trasformato (traslazione, scala, rotazione,
''' mirror interno).
''' Logicamente è l'inverso di InsertBlockCommand: tu passi un selection set,
''' lui restituisce il disegno "scomposto".
''' Auto-termina nella Activate(): non richiede interazione mouse.
''' </summary>
Public Class ExplodeCommand
    Inherits CommandBase

    Private _toExplode As List(Of EntityBase)

    Public Sub New(canvas As DrawingCanvas, selected As List(Of EntityBase))
        MyBase.New(canvas)
        _toExplode = selected
    End Sub

    Public Overrides Sub Activate()
        MyBase.Activate()

        ' A missing selection counts as empty. Entities that are not blocks, and blocks without a
        ' Definition, are skipped. ToList takes a snapshot so _toExplode can be changed inside the
        ' loop.
        Dim bucket = (If(_toExplode, New List(Of EntityBase)())).OfType(Of BlockReference)() _
                                                               .Where(Function(br) br.Definition IsNot Nothing) _
                                                               .ToList()
        If bucket.Count = 0 Then
            SetPrompt("ESPLODI: Nessun blocco selezionato")
            Finish() : Return
        End If

        For Each br As BlockReference In bucket
            ' The pieces get every placement value of the reference and end up on the reference's
            ' layer.
            Dim exploded = br.Definition.Explode(br.InsertionPoint,
                                                 br.ScaleX, br.ScaleY,
                                                 br.RotationDeg, br.Layer,
                                                 br.InsertionZ, br.MirrorZ)
            ' The reference is removed before its pieces are added, so the block and its loose
            ' copy never coexist.
            Document.RemoveEntity(br)

            For Each ent As EntityBase In exploded
                Document.AddEntity(ent)
            Next

            ' Only exploded blocks leave the caller's list. Other selected entities stay in it.
            _toExplode.Remove(br)
        Next

        _canvas.Invalidate()
        Finish()
    End Sub

    Public Overrides Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF) : End Sub
    Public Overrides Sub OnMouseMove(e As MouseEventArgs, worldPt As PointF) : End Sub
    Public Overrides Sub OnMouseUp(e As MouseEventArgs, worldPt As PointF)   : End Sub

End Class
End Namespace
