' Delays another sample source by emitting a fixed number of zero samples before forwarding reads
' to it; the silence counter persists across calls, so a single Read can end the silence and start
' the inner audio in the same buffer.
Imports NAudio.Wave

''' <summary>
''' Ritarda l'avvio della sorgente di offsetMs, leggendo zeri finché non si supera l'offset.
''' </summary>
Friend Class BgOffsetProvider
    Implements ISampleProvider

    Private ReadOnly inner As ISampleProvider
    Private ReadOnly offsetSamples As Long
    Private suppliedSilent As Long

    Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat

    Public Sub New(inner As ISampleProvider, offsetMs As Integer)
        Me.inner = inner
        _WaveFormat = inner.WaveFormat
        Dim msToSamples = inner.WaveFormat.SampleRate / 1000.0
        ' Milliseconds become whole frames, then interleaved samples; e.g. 250 ms at 44100 Hz
        ' stereo is 11025 frames, or 22050 samples, and a negative offset clamps to zero.
        Me.offsetSamples = Math.Max(0L, CLng(offsetMs * msToSamples) * inner.WaveFormat.Channels)
        Me.suppliedSilent = 0
    End Sub

    Public Function Read(buffer As Single(), offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
        Dim produced As Integer = 0

        ' 1) ancora silenzio?
        If suppliedSilent < offsetSamples Then
            Dim silentThis As Integer = CInt(Math.Min(offsetSamples - suppliedSilent, count))
            Array.Clear(buffer, offset, silentThis)
            suppliedSilent += silentThis
            produced += silentThis
            offset += silentThis
            count -= silentThis
            If count = 0 Then Return produced
        End If

        ' 2) peschiamo realmente
        If count > 0 Then
            produced += inner.Read(buffer, offset, count)
        End If
        Return produced
    End Function
End Class
