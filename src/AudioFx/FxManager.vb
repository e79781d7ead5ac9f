' Holds separate mic and master chains, each with its own sample rate and channel count, and
' forwards configuration, settings refreshes and buffers to them. Configure must come before
' processing; RefreshFromSettings also rebuilds the limiter's lookahead and resets its gain.
Imports System

Namespace AudioFx
Public Class FxManager
    Private micChain As New MicFxChain()
    Private masterChain As New MasterFxChain()

    Private micSr As Integer, micCh As Integer
    Private masterSr As Integer, masterCh As Integer

    Public Sub Configure(sampleRateMic As Integer, micChannels As Integer, sampleRateMaster As Integer, masterChannels As Integer)
        micSr = sampleRateMic : micCh = micChannels
        masterSr = sampleRateMaster : masterCh = masterChannels
        micChain.Configure(micSr, micCh)
        masterChain.Configure(masterSr, masterCh)
    End Sub

    Public Sub RefreshFromSettings()
        micChain.UpdateFromSettings()
        masterChain.UpdateFromSettings()
    End Sub

    ''' <summary>
    ''' The chain changes the buffer's contents in place.
    ''' </summary>
    Public Sub ProcessMic(ByRef buf() As Single, frames As Integer, channels As Integer)
        micChain.ProcessInPlace(buf, frames, channels)
    End Sub

    Public Sub ProcessMaster(ByRef buf() As Single, frames As Integer, channels As Integer)
        masterChain.ProcessInPlace(buf, frames, channels)
    End Sub
End Class
End Namespace
