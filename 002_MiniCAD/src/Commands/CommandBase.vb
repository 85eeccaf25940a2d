' Base class for interactive canvas commands: it holds the canvas, an active flag and the prompt
' text, and turns lifecycle changes into events. Activate sets the flag. Finish and Cancel clear
' it and raise CommandFinished or CommandCancelled. SetPrompt stores PromptText before raising
' PromptChanged, so listeners reading the property see the new text. Subclasses must implement
' mouse down, move and up; the key, preview and raw-keypress hooks default to doing nothing or
' returning False, except that Escape cancels. Document and Viewport are read from the canvas on
' every access.
Imports System.Drawing
Imports System.Windows.Forms
Imports MiniCAD.Drawing
Imports MiniCAD.Entities

Namespace MiniCAD.Commands
    Public MustInherit Class CommandBase
        Protected _canvas As DrawingCanvas

        Public ReadOnly Property Canvas As DrawingCanvas
            Get
                Return _canvas
            End Get
        End Property

        Private _IsActive As Boolean = False
        Property IsActive() As Boolean
            Get
                Return _IsActive
            End Get
            Set(ByVal value As Boolean)
                _IsActive = value
            End Set
        End Property

        Private _PromptText As String = ""
        Property PromptText() As String
            Get
                Return _PromptText
            End Get
            Set(ByVal value As String)
                _PromptText = value
            End Set
        End Property


        Sub New(canvas As DrawingCanvas)
            _canvas = canvas
        End Sub

        Overridable Sub Activate()
            IsActive = True
        End Sub

        ''' <summary>
        ''' Clears the flag without raising any event, unlike Cancel and Finish.
        ''' </summary>
        Overridable Sub Deactivate()
            IsActive = False
        End Sub

        Overridable Sub Cancel()
            IsActive = False
            ' The event is raised after the flag is cleared, so handlers see IsActive as False.
            RaiseEvent CommandCancelled(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Takes the pick-first selection (the entities passing <paramref name="filter"/>, all of
        ''' them when it is Nothing), clears the canvas selection and returns what was taken.
        ''' </summary>
        Protected Function TakePreselection(filter As Func(Of EntityBase, Boolean)) As List(Of EntityBase)
            ' ToList copies the selection before ClearSelection, so the returned list survives the
            ' clearing. A Nothing filter takes every selected entity.
            Dim taken = _canvas.SelectedEntities.Where(Function(ent) filter Is Nothing OrElse filter(ent)).ToList()
            _canvas.ClearSelection()
            Return taken
        End Function

        Protected Sub Finish()
            IsActive = False
            ' Finish is Protected, so only the command itself can end with success; outside code
            ' can only Cancel or Deactivate it.
            RaiseEvent CommandFinished(Me, EventArgs.Empty)
        End Sub

        Public Event PromptChanged(sender As Object, prompt As String)
        Public Event CommandFinished(sender As Object, e As EventArgs)
        Public Event CommandCancelled(sender As Object, e As EventArgs)

        Protected Sub SetPrompt(text As String)
            PromptText = text
            RaiseEvent PromptChanged(Me, text)
        End Sub

        Public Overridable Sub OnKeyDown(e As KeyEventArgs)
            If e.KeyCode = Keys.Escape Then
                ' An override that handles other keys should call this base method to keep Escape
                ' working.
                Cancel()
            End If
        End Sub

        Public MustOverride Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF)

        Public MustOverride Sub OnMouseMove(e As MouseEventArgs, worldPt As PointF)

        Public Overridable Sub OnKeyPress(e As KeyPressEventArgs)
        End Sub

        Public Overridable Function WantsRawKeyPress() As Boolean
            Return False
        End Function

        Public MustOverride Sub OnMouseUp(e As MouseEventArgs, worldPt As PointF)

        Public Overridable Sub DrawPreview(g As Graphics, vp As Viewport)
        End Sub

        Public Overridable Function IsHandlingPreviewFor(ent As EntityBase) As Boolean
            Return False
        End Function

        ''' <summary>Shortcut to the drawing document.</summary>
        Protected ReadOnly Property Document As DrawingDocument
            Get
                Return _canvas.Document
            End Get
        End Property

        ''' <summary>Shortcut to the viewport.</summary>
        Protected ReadOnly Property Viewport As Viewport
            Get
                Return _canvas.Viewport
            End Get
        End Property

        ''' <summary>If Shift is held, constrain (toPt - fromPt) to the nearest 45° multiple.</summary>
        Protected Shared Function ApplyAngleSnap(fromPt As PointF, toPt As PointF) As PointF
            ' ModifierKeys reads the live keyboard state at the time of the call, not the state
            ' stored in a mouse event.
            If (Control.ModifierKeys And Keys.Shift) <> Keys.Shift Then Return toPt
            Dim dx As Double = toPt.X - fromPt.X, dy As Double = toPt.Y - fromPt.Y
            Dim dist = Math.Sqrt(dx * dx + dy * dy)
            ' Below 1e-9 the angle is undefined, so the point comes back unchanged.
            If dist < 0.000000001 Then Return toPt
            Const Step45 = Math.PI / 4.0
            ' Example: from (0,0) to (10,3) the angle is about 16.7°. Dividing by 45° gives 0.37,
            ' which rounds to 0, so the result is about (10.44, 0). Math.Round sends an exact
            ' 22.5° case (0.5) to the even value, 0.
            Dim snapped = Math.Round(Math.Atan2(dy, dx) / Step45) * Step45
            Return New PointF(CSng(fromPt.X + dist * Math.Cos(snapped)),
                              CSng(fromPt.Y + dist * Math.Sin(snapped)))
        End Function
    End Class

End Namespace
