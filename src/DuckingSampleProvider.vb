' Lowers the target stream's level while the control stream is loud. Both streams are read in
' lockstep into reusable scratch buffers, and each frame's control peak is compared with the
' threshold. An envelope that persists between calls moves toward the attenuation gain or back to
' unity, and it scales the target frame. The output uses the target's format, so the control
' stream must share its channel layout.
Imports NAudio.Wave

''' <summary>
''' Effetto “ducking” pro: se il control supera threshold, abbassa target con curva esponenziale.
''' </summary>
Friend Class DuckingSampleProvider
    Implements ISampleProvider

    Private ReadOnly _control As ISampleProvider
    Private ReadOnly _target As ISampleProvider
    Private ReadOnly _waveFormat As WaveFormat
    Private ReadOnly _threshold As Single
    Private ReadOnly _attenuation As Single
    Private ReadOnly _attackCoeff As Single
    Private ReadOnly _releaseCoeff As Single

    Private _ctrlBuf As Single()
    Private _tgtBuf As Single()
    Private _envelope As Single = 1.0F

    Public Sub New(control As ISampleProvider, target As ISampleProvider, thresholdDb As Integer,
                   attenuationDb As Integer, attackMs As Integer, releaseMs As Integer)
        _control = control
        _target = target
        _waveFormat = target.WaveFormat

        ' conversioni in lineare e in coefficienti esponenziali
        _threshold = CSng(10 ^ (thresholdDb / 20.0))
        Dim attLinear = CSng(10 ^ (attenuationDb / 20.0))
        ' Gain is clamped to 0..1, so a positive attenuationDb means no ducking; e.g. -12 dB gives
        ' about 0.251, and a -30 dB threshold gives about 0.0316.
        _attenuation = Math.Max(0.0F, Math.Min(1.0F, attLinear))

        Dim sr As Single = _waveFormat.SampleRate
        ' This is the per-frame smoothing factor; zero or negative times give 1, so the envelope
        ' jumps straight to its goal, while 10 ms at 48000 Hz gives about 0.0021.
        _attackCoeff = If(attackMs <= 0, 1.0F, CSng(1 - Math.Exp(-1.0 / (attackMs * 0.001 * sr))))
        _releaseCoeff = If(releaseMs <= 0, 1.0F, CSng(1 - Math.Exp(-1.0 / (releaseMs * 0.001 * sr))))
    End Sub

    Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
        Get
            Return _waveFormat
        End Get
    End Property

    Public Function Read(buffer() As Single, offset As Integer, count As Integer) As Integer _
        Implements ISampleProvider.Read

        ' (ri)alloca buffer se serve
        If _ctrlBuf Is Nothing OrElse _ctrlBuf.Length < count Then ReDim _ctrlBuf(count - 1)
        If _tgtBuf Is Nothing OrElse _tgtBuf.Length < count Then ReDim _tgtBuf(count - 1)

        Dim nCtrl = _control.Read(_ctrlBuf, 0, count)
        Dim nTgt = _target.Read(_tgtBuf, 0, count)

        ' The longer read sets the length and the shorter buffer is zero-padded, so a silent or
        ' finished control lets the envelope release while the target plays on.
        Dim n = Math.Max(nCtrl, nTgt)
        If n = 0 Then Return 0

        If nCtrl < n Then Array.Clear(_ctrlBuf, nCtrl, n - nCtrl)
        If nTgt < n Then Array.Clear(_tgtBuf, nTgt, n - nTgt)

        Dim ch = _waveFormat.Channels
        For i As Integer = 0 To n - 1 Step ch
            Dim peak As Single = 0
            For c As Integer = 0 To ch - 1
                Dim absVal As Single = Math.Abs(_ctrlBuf(i + c))
                If absVal > peak Then peak = absVal
            Next
            Dim desired As Single = If(peak >= _threshold, _attenuation, 1)
            If peak >= _threshold Then
                ' attack
                _envelope += _attackCoeff * (desired - _envelope)
            Else
                ' release
                _envelope += _releaseCoeff * (desired - _envelope)
            End If
            For c As Integer = 0 To ch - 1
                buffer(offset + i + c) = _tgtBuf(i + c) * _envelope
            Next
        Next

        Return n
    End Function
End Class
