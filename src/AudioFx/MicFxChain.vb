' Processes the mic signal in place through the high-pass filter, gate and compressor, in that
' order. Each stage is enabled only when both the general mic flag and its own flag are set.
Namespace AudioFx
Public Class MicFxChain
    Private _sr As Integer, _ch As Integer
    Private hpf As New FxHighPass()
    Private gate As New FxGate()
    Private comp As New FxCompressor()

    ''' <summary>
    ''' Each stage is configured before UpdateFromSettings, which uses the sample rate each stage
    ''' stored.
    ''' </summary>
    Public Sub Configure(sampleRate As Integer, channels As Integer)
        _sr = sampleRate : _ch = channels
        hpf.Configure(_sr, _ch)
        gate.Configure(_sr, _ch)
        comp.Configure(_sr, _ch)
        UpdateFromSettings()
    End Sub

    Public Sub UpdateFromSettings()
        hpf.UpdateEnabled(My.Settings.Fx_Mic_Enable AndAlso My.Settings.Fx_Mic_Hpf_Enable)
        hpf.UpdateFromSettings()
        gate.UpdateEnabled(My.Settings.Fx_Mic_Enable AndAlso My.Settings.Fx_Mic_Gate_Enable)
        gate.UpdateFromSettings()
        comp.UpdateEnabled(My.Settings.Fx_Mic_Enable AndAlso My.Settings.Fx_Mic_Comp_Enable)
        comp.UpdateFromSettings()
    End Sub

    Public Sub ProcessInPlace(buffer() As Single, frames As Integer, channels As Integer)
        ' The general mic flag is read live here, so clearing it bypasses every stage even before
        ' UpdateFromSettings runs.
        If Not My.Settings.Fx_Mic_Enable Then Exit Sub
        If buffer Is Nothing OrElse frames <= 0 Then Exit Sub
        hpf.ProcessInPlace(buffer, frames, channels)
        gate.ProcessInPlace(buffer, frames, channels)
        comp.ProcessInPlace(buffer, frames, channels)
    End Sub
End Class
End Namespace
