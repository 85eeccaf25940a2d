Option Strict Off

Imports System.Windows.Forms
Imports System.Drawing

Namespace MiniCAD.Forms
    ''' <summary>
    ''' Reports every mouse-button press in the application, client or
    ''' non-client area, so that an open flyout can close itself when
    ''' the user clicks somewhere outside it.
    '''
    ''' Why a filter does not steal real input:
    ''' we never eat the message. We return <c>False</c> so the click
    ''' reaches the target control normally. We only *observe* the
    ''' cursor position and hand it to the supplied callback.
    ''' </summary>
    Friend Class FlyoutOutsideClickFilter
        Implements IMessageFilter

        ''' <summary>
        ''' Mouse-button-down codes. The non-client ones also report presses on a window's title bar
        ''' and border, not just its client area.
        ''' </summary>
        Private Const WM_LBUTTONDOWN As Integer = &H201
        Private Const WM_RBUTTONDOWN As Integer = &H204
        Private Const WM_MBUTTONDOWN As Integer = &H207
        Private Const WM_NCLBUTTONDOWN As Integer = &HA1
        Private Const WM_NCRBUTTONDOWN As Integer = &HA4
        Private Const WM_NCMBUTTONDOWN As Integer = &HA7

        Private ReadOnly _onMouseDown As Action(Of Point)

        ''' <summary>
        ''' <paramref name="onMouseDown"/> gets the cursor position in
        ''' screen coordinates every time a mouse button goes down
        ''' (client or non-client). It is the caller's job to decide
        ''' whether the point is "inside" its popup and deactivate
        ''' accordingly. Keeping the filter agnostic of the flyout
        ''' shape means one filter class serves every popup.
        ''' </summary>
        Public Sub New(onMouseDown As Action(Of Point))
            ' Called for every listed press on this thread's message loop, before the target
            ' control sees the click. A Nothing callback throws on the first press.
            _onMouseDown = onMouseDown
        End Sub

        Public Function PreFilterMessage(ByRef m As Message) As Boolean _
            Implements IMessageFilter.PreFilterMessage

            Select Case m.Msg
                ' Only button-down messages are listed. Releases and moves never reach the
                ' callback.
                Case WM_LBUTTONDOWN,
                     WM_RBUTTONDOWN,
                     WM_MBUTTONDOWN,
                     WM_NCLBUTTONDOWN,
                     WM_NCRBUTTONDOWN,
                     WM_NCMBUTTONDOWN
                    ' Cursor.Position is already in screen coordinates
                    ' for both client and non-client messages.
                    _onMouseDown(Cursor.Position)
            End Select

            ' Never swallow the click: let it fall through to the
            ' target control so it does its normal work. We only
            ' observe here.
            Return False
        End Function

    End Class
End Namespace
