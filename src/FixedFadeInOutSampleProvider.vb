' Applies linear fade-in and fade-out gains to a source, tracking how many interleaved samples
' have passed, so fade lengths and the total are counted in samples, not frames. Each frame gets
' one gain, applied to all its channels.
Imports NAudio.Wave

''' <summary>
''' Fade-in e fade-out lineari su n samples.
''' </summary>
Friend Class FixedFadeInOutSampleProvider
    Implements ISampleProvider

    Private ReadOnly _src As ISampleProvider
    Private ReadOnly _totalSamples As Long
    Private ReadOnly _fadeInSamples As Long
    Private ReadOnly _fadeOutSamples As Long
    Private _pos As Long = 0
    Private _buf As Single()

    Public Sub New(src As ISampleProvider, totalSamples As Long,
                   fadeInSamples As Long, fadeOutSamples As Long)
        _src = src
        _totalSamples = Math.Max(0L, totalSamples)
        _fadeInSamples = Math.Max(0L, fadeInSamples)
        _fadeOutSamples = Math.Max(0L, fadeOutSamples)
    End Sub

    Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
        Get
            Return _src.WaveFormat
        End Get
    End Property

    Public Function Read(buffer() As Single, offset As Integer, count As Integer) As Integer _
        Implements ISampleProvider.Read

        If _buf Is Nothing OrElse _buf.Length < count Then ReDim _buf(count - 1)
        Dim n = _src.Read(_buf, 0, count)
        If n <= 0 Then Return 0

        Dim ch = WaveFormat.Channels
        For i = 0 To n - 1 Step ch
            Dim absPos = _pos + i
            ' 1) calcola gain fade-in e fade-out
            Dim gainIn As Single = 1, gainOut As Single = 1
            If _fadeInSamples > 0 AndAlso absPos < _fadeInSamples Then
                ' Ramps from 0 at the first frame; with a 1000-sample fade-in, absPos 500 gives
                ' 0.5.
                gainIn = CSng(absPos) / CSng(_fadeInSamples)
            End If
            If _fadeOutSamples > 0 AndAlso _totalSamples > 0 Then
                Dim remain = _totalSamples - absPos
                If remain <= _fadeOutSamples Then
                    ' With a total of 10000 and a fade-out of 2000, absPos 9000 leaves 1000,
                    ' giving 0.5; past the total the gain stays 0, because the source itself is
                    ' not stopped here.
                    gainOut = CSng(Math.Max(0L, remain)) / CSng(_fadeOutSamples)
                End If
            End If
            ' Where the fades overlap, the lower gain wins; a zero total or a zero fade length
            ' leaves that side at 1.
            Dim gain = Math.Min(gainIn, gainOut)
            ' 2) applica gain a tutti i canali
            For c = 0 To ch - 1
                buffer(offset + i + c) = _buf(i + c) * gain
            Next
        Next

        _pos += n
        Return n
    End Function
End Class
