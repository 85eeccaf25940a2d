' Animates a form's Opacity in 15 ms timer ticks, either up to fully opaque once the form is first
' shown, or down toward zero followed by Close. Each call creates its own timer. Its Tick handler
' captures the form and the timer, so the timer stops and disposes itself when the fade ends or
' when the form is already disposed.
Option Strict On
Option Explicit On

Namespace MiniCAD.Forms
Friend Module FormFadeHelper
    Private Const StepMs As Integer = 15

    Friend Sub FadeIn(frm As Form, Optional durationMs As Integer = 180)
        ' The step count is durationMs \ StepMs using integer division, floored at 1 so that short
        ' durations cannot divide by zero. For example, 180 ms gives 12 steps of about 0.083 each,
        ' while 10 ms gives one step of 1.0.
        Dim stepSize As Double = 1.0 / Math.Max(1, durationMs \ StepMs)
        Dim tmr As New Timer With {.Interval = StepMs}
        AddHandler tmr.Tick, Sub(sender As Object, e As EventArgs)
                                 If frm.IsDisposed Then
                                     tmr.Stop() : tmr.Dispose() : Return
                                 End If
                                 Dim newOpacity As Double = frm.Opacity + stepSize
                                 If newOpacity >= 1.0 Then
                                     frm.Opacity = 1.0
                                     tmr.Stop() : tmr.Dispose()
                                 Else
                                     frm.Opacity = newOpacity
                                 End If
                             End Sub
        ' Ticks start only on Shown, and opacity rises from whatever value the form has at that
        ' point. A form that is already at 1.0 simply ends the fade on the first tick.
        AddHandler frm.Shown, Sub(sender As Object, e As EventArgs)
                                  tmr.Start()
                              End Sub
    End Sub

    Friend Sub FadeOutAndClose(frm As Form, Optional durationMs As Integer = 180)
        Dim stepSize As Double = 1.0 / Math.Max(1, durationMs \ StepMs)
        Dim tmr As New Timer With {.Interval = StepMs}
        AddHandler tmr.Tick, Sub(sender As Object, e As EventArgs)
                                 If frm.IsDisposed Then
                                     tmr.Stop() : tmr.Dispose() : Return
                                 End If
                                 Dim newOpacity As Double = frm.Opacity - stepSize
                                 ' Close is called in place of setting Opacity to zero, so the
                                 ' last visible step is the smallest positive value reached.
                                 If newOpacity <= 0.0 Then
                                     tmr.Stop() : tmr.Dispose()
                                     frm.Close()
                                 Else
                                     frm.Opacity = newOpacity
                                 End If
                             End Sub
        tmr.Start()
    End Sub
End Module
End Namespace
