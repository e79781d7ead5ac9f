' Caps a source at a fixed number of interleaved samples, counting what it actually delivered so
' that short reads do not use up the budget.
Imports NAudio.Wave

''' <summary>
''' Taglio netto: emette esattamente totalSamples campioni
''' e poi restituisce 0 (fine-lettura).
''' </summary>
Friend Class TruncatingSampleProvider
    Implements ISampleProvider

    Private ReadOnly _src As ISampleProvider
    Private ReadOnly _totalSamples As Long
    Private _consumed As Long

    Public Sub New(src As ISampleProvider, totalSamples As Long)
        _src = src
        _totalSamples = Math.Max(0L, totalSamples)
    End Sub

    Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
        Get
            Return _src.WaveFormat
        End Get
    End Property

    Public Function Read(buffer() As Single, offset As Integer, count As Integer) As Integer _
        Implements ISampleProvider.Read

        Dim remaining = _totalSamples - _consumed
        If remaining <= 0 Then Return 0

        ' Each read asks only for what is left; with a total of 1000, 900 consumed and a count of
        ' 4096, it requests 100 samples.
        Dim toRead = CInt(Math.Min(remaining, count))
        Dim n = _src.Read(buffer, offset, toRead)
        _consumed += n
        Return n ' se n < toRead → EOF
    End Function
End Class
