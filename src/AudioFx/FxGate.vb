' Mutes each channel of interleaved audio in place while its level stays below a threshold.
' Configure resets the state, with the gate open and the envelope at zero, then derives the
' threshold and release coefficient from the mic gate settings using the stored sample rate.
Option Strict On
Option Explicit On
Option Infer On

Namespace AudioFx
Public Class FxGate
    Implements IFxProcessor

    Private _sr As Integer = 48000
    Private _ch As Integer = 1
    Private _enabled As Boolean = False

    Private thresholdLin As Single = 0.0F
    Private releaseCoeff As Single = 0.0F
    Private gateState() As Single
    Private envelope() As Single

    Public Sub Configure(sampleRate As Integer, channels As Integer) Implements IFxProcessor.Configure
        _sr = Math.Max(8000, sampleRate)
        _ch = Math.Max(1, channels)
        ReDim gateState(_ch - 1) : ReDim envelope(_ch - 1)
        For c = 0 To _ch - 1
            gateState(c) = 1.0F
            envelope(c) = 0.0F
        Next
        UpdateFromSettings()
    End Sub

    Public Sub UpdateEnabled(enabled As Boolean) Implements IFxProcessor.UpdateEnabled
        _enabled = enabled
    End Sub

    Public Sub UpdateFromSettings() Implements IFxProcessor.UpdateFromSettings
        Dim thDb As Integer = FxHelpers.Clamp(My.Settings.Fx_Mic_Gate_ThresholdDb, -90, 0)
        Dim relMs As Integer = FxHelpers.Clamp(My.Settings.Fx_Mic_Gate_ReleaseMs, 10, 1000)
        thresholdLin = FxHelpers.DbToLin(thDb)
        releaseCoeff = CSng(1.0 - Math.Exp(-1.0 / (relMs * 0.001 * _sr)))
    End Sub

    Public Sub ProcessInPlace(buffer() As Single, frames As Integer, channels As Integer) Implements IFxProcessor.ProcessInPlace
        ' While disabled (the default), or when the channel count differs, the buffer is left
        ' unchanged.
        If Not _enabled OrElse buffer Is Nothing OrElse frames <= 0 OrElse channels <> _ch Then Exit Sub
        Dim idx As Integer = 0
        For i As Integer = 0 To frames - 1
            For c As Integer = 0 To _ch - 1
                Dim xs As Single = buffer(idx)
                Dim a As Single = Math.Abs(xs)
                ' The envelope jumps at once to any louder sample and decays toward quieter ones
                ' with the release coefficient.
                If a > envelope(c) Then
                    envelope(c) = a
                Else
                    envelope(c) += releaseCoeff * (a - envelope(c))
                End If
                Dim target As Single = If(envelope(c) >= thresholdLin, 1.0F, 0.0F)
                ' Opening uses a fixed 0.1 step per sample, so after 10 samples the gate is about
                ' 1 - 0.9^10 ≈ 0.65 open. Closing follows the release time, about 0.00021 per
                ' sample for 100 ms at 48000 Hz.
                Dim attack As Single = If(target > gateState(c), 0.1F, releaseCoeff)
                gateState(c) += attack * (target - gateState(c))
                buffer(idx) = xs * gateState(c)
                idx += 1
            Next
        Next
    End Sub
End Class
End Namespace
