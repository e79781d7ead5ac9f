' Takes a two-channel source and, in place in the caller's buffer, replaces each left/right pair
' with their average, so both channels carry identical content while the format and sample count
' stay unchanged.
Imports NAudio.Wave
Friend Class MonoToStereoSampleProvider
    Implements ISampleProvider

    Private ReadOnly _source As ISampleProvider
    Public Sub New(source As ISampleProvider)
        ' Any channel count other than two is rejected, because the loop assumes interleaved
        ' pairs.
        If source.WaveFormat.Channels <> 2 Then
            Throw New ArgumentException("La sorgente deve essere stereo per la conversione mono.")
        End If
        _source = source
    End Sub

    Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
        Get
            Return _source.WaveFormat
        End Get
    End Property

    Public Function Read(buffer() As Single, offset As Integer, count As Integer) As Integer _
        Implements ISampleProvider.Read

        Dim samplesRead As Integer = _source.Read(buffer, offset, count)
        If samplesRead = 0 Then Return 0

        ' Ogni coppia L/R viene ridotta a una sola media
        For i As Integer = 0 To samplesRead - 1 Step 2
            ' An unpaired trailing sample from an odd-length read is left unchanged.
            If i + 1 >= samplesRead Then Continue For
            Dim l = buffer(offset + i)
            Dim r = buffer(offset + i + 1)
            Dim avg = (l + r) * 0.5F
            buffer(offset + i) = avg
            buffer(offset + i + 1) = avg
        Next

        Return samplesRead
    End Function
End Class
