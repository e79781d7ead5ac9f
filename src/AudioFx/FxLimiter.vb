Option Strict On
Option Explicit On
Option Infer On

Namespace AudioFx
''' <summary>
''' Peak limiter that applies one gain to all channels of a frame. It is enabled and set to 0.89
''' (about -1 dB) until settings are read.
''' </summary>
Public Class FxLimiter
    Implements IFxProcessor

    Private _sr As Integer = 48000
    Private _ch As Integer = 2
    Private _enabled As Boolean = True

    Private thresholdLin As Single = 0.89F
    Private lookaheadMs As Integer = 3

    Private laBuf() As Single
    Private laSize As Integer = 0
    Private laWrite As Integer = 0
    Private curGain As Single = 1.0F
    Private releaseCoeff As Single = 0.9995F

    Public Sub Configure(sampleRate As Integer, channels As Integer) Implements IFxProcessor.Configure
        _sr = Math.Max(8000, sampleRate)
        _ch = Math.Max(1, channels)
        RebuildBuffer()
    End Sub

    Public Sub UpdateEnabled(enabled As Boolean) Implements IFxProcessor.UpdateEnabled
        _enabled = enabled
    End Sub

    Public Sub UpdateFromSettings() Implements IFxProcessor.UpdateFromSettings
        Dim thDb As Integer = FxHelpers.Clamp(My.Settings.Fx_Master_Limiter_ThresholdDb, -12, 0)
        thresholdLin = FxHelpers.DbToLin(thDb)
        lookaheadMs = FxHelpers.Clamp(My.Settings.Fx_Master_Limiter_LookAheadMs, 0, 10)
        RebuildBuffer()
    End Sub

    ''' <summary>
    ''' A 3 ms lookahead at 48000 Hz is 144 frames, or 288 samples for stereo; the buffer holds one
    ''' frame more, so the frame read back is the one written 144 frames earlier. A rebuild clears the
    ''' buffer and resets gain to unity, so every settings update restarts the limiter.
    ''' </summary>
    Private Sub RebuildBuffer()
        laSize = Math.Max(0, CInt(_sr * (lookaheadMs / 1000.0)))
        If laSize = 0 Then
            laBuf = Array.Empty(Of Single)()
        Else
            ReDim laBuf((laSize + 1) * _ch - 1)
        End If
        laWrite = 0
        curGain = 1.0F
    End Sub

    Public Sub ProcessInPlace(buffer() As Single, frames As Integer, channels As Integer) Implements IFxProcessor.ProcessInPlace
        If Not _enabled OrElse buffer Is Nothing OrElse frames <= 0 OrElse channels <> _ch Then Exit Sub

        ' The laSize test short-circuits, so laBuf is not touched while it is still unallocated.
        If laSize = 0 OrElse laBuf.Length = 0 Then
            ' No lookahead: limit in place
            Dim idxG As Integer = 0
            For i As Integer = 0 To frames - 1
                Dim peakNoLa As Single = 0.0F
                For c As Integer = 0 To _ch - 1
                    Dim a As Single = Math.Abs(buffer(idxG + c))
                    If a > peakNoLa Then peakNoLa = a
                Next
                Dim targetNoLa As Single = 1.0F
                If peakNoLa > thresholdLin AndAlso peakNoLa > 0.0F Then
                    targetNoLa = thresholdLin / peakNoLa
                End If
                ' Gain drops at once to the target, so this frame's peak ends up at or below the
                ' threshold.
                curGain = Math.Min(curGain, targetNoLa)
                For c As Integer = 0 To _ch - 1
                    buffer(idxG + c) *= curGain
                Next
                ' The gap to unity shrinks by 0.05% per frame, a time constant of about 2000
                ' frames (about 42 ms at 48000 Hz). The coefficient is per frame, so the release
                ' time in milliseconds changes with the sample rate.
                curGain = 1.0F - (1.0F - curGain) * releaseCoeff
                idxG += _ch
            Next
            Exit Sub
        End If

        Dim n As Integer = frames * _ch
        Dim laRead As Integer = (laWrite + _ch) Mod laBuf.Length
        Dim idx As Integer = 0

        While idx < n
            ' Measure peak from the current dry input.
            Dim peak As Single = 0.0F
            For c As Integer = 0 To _ch - 1
                Dim a As Single = Math.Abs(buffer(idx + c))
                If a > peak Then peak = a
            Next

            Dim target As Single = 1.0F
            If peak > thresholdLin AndAlso peak > 0.0F Then
                target = thresholdLin / peak
            End If

            ' Fast attack (target <= curGain), slow release (smoothly towards 1.0 via per-frame update below)
            curGain = Math.Min(curGain, target)

            ' Write dry input into lookahead buffer
            For c As Integer = 0 To _ch - 1
                laBuf(laWrite) = buffer(idx + c)
                laWrite += 1
                ' The index wraps at (laSize + 1) × channels, the interleaved buffer length.
                If laWrite >= laBuf.Length Then laWrite = 0
            Next

            ' Read samples at laRead (the oldest frame, laSize frames back) and apply gain
            For c As Integer = 0 To _ch - 1
                Dim s As Single = laBuf(laRead)
                buffer(idx + c) = s * curGain
                laRead += 1
                If laRead >= laBuf.Length Then laRead = 0
            Next

            ' Release per frame
            curGain = 1.0F - (1.0F - curGain) * releaseCoeff
            idx += _ch
        End While
    End Sub
End Class
End Namespace
