' Compresses interleaved audio in place, using settings from the mic compressor. Configure must
' run first: it sizes the per-channel envelope and gain state, then derives the threshold, ratio,
' coefficients and makeup gain through UpdateFromSettings, which uses the sample rate Configure
' stored. For each frame, ProcessInPlace follows a smoothed peak envelope, maps it to a target
' gain, smooths that gain and applies it with makeup.
Option Strict On
Option Explicit On
Option Infer On

Namespace AudioFx
Public Class FxCompressor
    Implements IFxProcessor

    Private _sr As Integer = 48000
    Private _ch As Integer = 1
    Private _enabled As Boolean = False

    Private thresholdLin As Single = 0.0F
    Private ratio As Single = 1.0F
    Private attackCoeff As Single = 0.0F
    Private releaseCoeff As Single = 0.0F
    Private makeupGain As Single = 1.0F

    Private envelope() As Single
    Private gainReduction() As Single

    Public Sub Configure(sampleRate As Integer, channels As Integer) Implements IFxProcessor.Configure
        _sr = Math.Max(8000, sampleRate)
        _ch = Math.Max(1, channels)
        ReDim envelope(_ch - 1)
        ReDim gainReduction(_ch - 1)
        For c = 0 To _ch - 1
            envelope(c) = 0.0F
            gainReduction(c) = 1.0F
        Next
        UpdateFromSettings()
    End Sub

    Public Sub UpdateEnabled(enabled As Boolean) Implements IFxProcessor.UpdateEnabled
        _enabled = enabled
    End Sub

    Public Sub UpdateFromSettings() Implements IFxProcessor.UpdateFromSettings
        Dim th As Integer = FxHelpers.Clamp(My.Settings.Fx_Mic_Comp_ThresholdDb, -40, 0)
        Dim r As Decimal = Math.Max(1D, Math.Min(12D, My.Settings.Fx_Mic_Comp_Ratio))
        Dim atk As Integer = FxHelpers.Clamp(My.Settings.Fx_Mic_Comp_AttackMs, 0, 100)
        Dim rel As Integer = FxHelpers.Clamp(My.Settings.Fx_Mic_Comp_ReleaseMs, 20, 1000)
        Dim mk As Integer = FxHelpers.Clamp(My.Settings.Fx_Mic_Comp_MakeupDb, 0, 24)

        thresholdLin = FxHelpers.DbToLin(th)
        ratio = CSng(r)
        makeupGain = FxHelpers.DbToLin(mk)

        ' Times become one-pole smoothing coefficients: 10 ms at 48000 Hz spans 480 samples, so 1
        ' - exp(-1/480) ≈ 0.00208. A 0 ms attack gives 1, an instant jump, and avoids dividing by
        ' zero.
        If atk > 0 Then
            attackCoeff = CSng(1.0 - Math.Exp(-1.0 / (atk * 0.001 * _sr)))
        Else
            attackCoeff = 1.0F
        End If

        releaseCoeff = CSng(1.0 - Math.Exp(-1.0 / (rel * 0.001 * _sr)))
    End Sub

    Public Sub ProcessInPlace(buffer() As Single, frames As Integer, channels As Integer) Implements IFxProcessor.ProcessInPlace
        ' While disabled (the default), or when the channel count differs from the configured one,
        ' the buffer is left untouched.
        If Not _enabled OrElse buffer Is Nothing OrElse frames <= 0 OrElse channels <> _ch Then Exit Sub

        Dim idx As Integer = 0
        For i As Integer = 0 To frames - 1
            ' All channels share one peak, and Configure gives their state equal starting values,
            ' so every channel of a frame receives the same gain.
            Dim peak As Single = 0.0F
            ' link peak across channels
            For c = 0 To _ch - 1
                Dim a As Single = Math.Abs(buffer(idx + c))
                If a > peak Then peak = a
            Next
            ' update envelope
            For c = 0 To _ch - 1
                If peak > envelope(c) Then
                    envelope(c) += attackCoeff * (peak - envelope(c))
                Else
                    envelope(c) += releaseCoeff * (peak - envelope(c))
                End If
                Dim target As Single = 1.0F
                ' Above threshold the gain is (envelope/threshold)^(1/ratio - 1). At twice the
                ' threshold with ratio 4 that is 2^-0.75 ≈ 0.595; ratio 1 gives exponent 0, so no
                ' reduction.
                If envelope(c) > thresholdLin Then
                    target = CSng(Math.Pow(envelope(c) / thresholdLin, (1.0 / ratio) - 1.0))
                End If
                ' Gain falls with the attack coefficient and recovers with the release
                ' coefficient.
                Dim ga As Single = If(target < gainReduction(c), attackCoeff, releaseCoeff)
                gainReduction(c) += ga * (target - gainReduction(c))
                buffer(idx) = buffer(idx) * gainReduction(c) * makeupGain
                buffer(idx) = FxHelpers.ClampF(buffer(idx), -1.0F, 1.0F)
                idx += 1
            Next
        Next
    End Sub
End Class
End Namespace
