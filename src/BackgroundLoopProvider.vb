Imports NAudio.Wave

''' <summary>
''' Background con loop “crossfade-free”; prima dell'audio emette silenzio
''' per la durata dell'offset, così combacia con l'audio in uscita.
''' </summary>
Friend Class BackgroundLoopProvider
    Implements ISampleProvider

    Private ReadOnly _waveFormat As WaveFormat
    Private ReadOnly _data As Single()
    Private _pos As Long = 0
    Private _remainingOffsetSamples As Long

    ''' <summary>
    ''' Inizializza il provider: carica l’intero file in memoria
    ''' e calcola i campioni di silenzio iniziale.
    ''' </summary>
    Public Sub New(src As ISampleProvider, offsetMs As Integer)
        _waveFormat = src.WaveFormat
        ' calcola quanti campioni di silenzio emettere all’inizio
        _remainingOffsetSamples =
            CLng(offsetMs / 1000.0 * _waveFormat.SampleRate) * _waveFormat.Channels

        ' carica tutto
        Dim ls As New List(Of Single)(65536)
        ' The whole source is read into memory until it returns 0, so it is fully consumed here.
        Dim tmp(4095) As Single
        While True
            Dim n = src.Read(tmp, 0, tmp.Length)
            If n <= 0 Then Exit While
            For i = 0 To n - 1
                ls.Add(tmp(i))
            Next
        End While

        If ls.Count = 0 Then
            ' An empty source becomes a single zero sample, so the loop below plays silence.
            ReDim _data(0) ' per non andare mai in out-of-range
        Else
            _data = ls.ToArray()
        End If
    End Sub

    Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
        Get
            Return _waveFormat
        End Get
    End Property

    Public Function Read(buffer() As Single, offset As Integer, count As Integer) As Integer _
        Implements ISampleProvider.Read

        Dim total As Integer = 0

        ' (0) Se siamo ancora nell'offset, emetti silenzio
        If _remainingOffsetSamples > 0 Then
            ' The silence length is rounded to whole frames and then multiplied by the channel
            ' count. For example, 500 ms at 48000 Hz stereo gives 48000 samples. A negative offset
            ' skips this block.
            Dim toClear As Integer = CInt(Math.Min(_remainingOffsetSamples, CLng(count)))
            Array.Clear(buffer, offset, toClear)
            _remainingOffsetSamples -= toClear
            offset += toClear
            count -= toClear
            total += toClear
            ' If the offset filled the request, no loop data is copied.
            If count = 0 Then Return total
        End If

        ' (1) loop-fill “crossfade-free”: leggi pezzetti da _data
        If _data.Length = 0 Then
            ' nessun audio: silenzio continuo
            Array.Clear(buffer, offset, count)
            total += count
            Return total
        End If

        ' Every call fills the whole count, so this provider never reports the end of the stream.
        ' A caller must cut it, for example with TruncatingSampleProvider.
        While count > 0
            Dim idx = _pos Mod _data.Length
            ' Each fragment stops at the end of _data so the copy wraps back to its start. For
            ' example, with length 1000 and _pos 2900, idx is 900 and frag is at most 100.
            Dim frag = CInt(Math.Min(count, _data.Length - idx))
            If frag <= 0 Then
                _pos = 0
                frag = Math.Min(count, _data.Length)
            End If

            Array.Copy(_data, CInt(_pos Mod _data.Length), buffer, offset, frag)
            _pos += frag : offset += frag : count -= frag : total += frag
        End While

        Return total
    End Function
End Class
