' Runs the master bus through one limiter, whose enabled flag and parameters are read again from
' the master limiter settings on Configure and on each UpdateFromSettings.
Namespace AudioFx
Public Class MasterFxChain
    Private _sr As Integer, _ch As Integer
    Private limiter As New FxLimiter()

    Public Sub Configure(sampleRate As Integer, channels As Integer)
        _sr = sampleRate : _ch = channels
        limiter.Configure(_sr, _ch)
        UpdateFromSettings()
    End Sub

    Public Sub UpdateFromSettings()
        limiter.UpdateEnabled(My.Settings.Fx_Master_Limiter_Enable)
        limiter.UpdateFromSettings()
    End Sub

    Public Sub ProcessInPlace(buffer() As Single, frames As Integer, channels As Integer)
        limiter.ProcessInPlace(buffer, frames, channels)
    End Sub
End Class
End Namespace
