' Removes low frequencies from interleaved audio in place with a first-order high-pass filter,
' keeping one previous input and output per channel. Configure zeroes that history and computes
' the coefficient from the current cutoff, which stays 80 Hz until UpdateFromSettings reads the
' setting; the stage starts enabled.
Option Strict On
Option Explicit On
Option Infer On

Namespace AudioFx
Public Class FxHighPass
    Implements IFxProcessor

    Private _sr As Integer = 48000
    Private _ch As Integer = 1
    Private _enabled As Boolean = True

    Private lastX() As Single
    Private lastY() As Single
    Private alpha As Single = 0.0F
    Private cutoffHz As Integer = 80

    Public Sub Configure(sampleRate As Integer, channels As Integer) Implements IFxProcessor.Configure
        _sr = Math.Max(8000, sampleRate)
        _ch = Math.Max(1, channels)
        ReDim lastX(_ch - 1)
        ReDim lastY(_ch - 1)
        RecalcAlpha()
    End Sub

    Public Sub UpdateEnabled(enabled As Boolean) Implements IFxProcessor.UpdateEnabled
        _enabled = enabled
    End Sub

    Public Sub UpdateFromSettings() Implements IFxProcessor.UpdateFromSettings
        cutoffHz = FxHelpers.Clamp(My.Settings.Fx_Mic_Hpf_Hz, 20, 200)
        RecalcAlpha()
    End Sub

    Private Sub RecalcAlpha()
        ' alpha = tau/(tau + dt). At 80 Hz and 48000 Hz, tau ≈ 0.001989 s and dt ≈ 0.0000208 s, so
        ' alpha ≈ 0.9896; a higher cutoff lowers alpha.
        Dim tau As Double = 1.0 / (2 * Math.PI * Math.Max(20, cutoffHz))
        Dim dt As Double = 1.0 / _sr
        alpha = CSng(tau / (tau + dt))
    End Sub

    Public Sub ProcessInPlace(buffer() As Single, frames As Integer, channels As Integer) Implements IFxProcessor.ProcessInPlace
        If Not _enabled OrElse buffer Is Nothing OrElse frames <= 0 OrElse channels <> _ch Then Exit Sub

        Dim idx As Integer = 0
        For i As Integer = 0 To frames - 1
            For c As Integer = 0 To _ch - 1
                Dim x As Single = buffer(idx)
                ' The output is alpha times the previous output plus the change in input, so a
                ' constant input decays toward zero.
                Dim y As Single = alpha * (lastY(c) + x - lastX(c))
                lastX(c) = x
                lastY(c) = y
                buffer(idx) = y
                idx += 1
            Next
        Next
    End Sub
End Class
End Namespace
