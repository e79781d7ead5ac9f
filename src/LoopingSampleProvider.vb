Imports NAudio.Wave

''' <summary>
'''     Ripete la sorgente «factory» quando termina, finché ne serve altra.
'''     Se <c>looping=false</c> si ferma alla prima iterazione.
''' </summary>
Friend Class LoopingSampleProvider
    Implements ISampleProvider

    Private ReadOnly factory As Func(Of ISampleProvider)
    Private current As ISampleProvider
    Private ReadOnly looping As Boolean

    Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat


    Public Sub New(factory As Func(Of ISampleProvider), looping As Boolean)
        Me.factory = factory
        Me.looping = looping
        ' The factory runs once here. The first instance fixes WaveFormat, and every later
        ' instance must match it.
        current = factory.Invoke()
        _WaveFormat = current.WaveFormat
    End Sub

    Public Function Read(buffer As Single(), offset As Integer, count As Integer) As Integer _
        Implements ISampleProvider.Read

        Dim total As Integer = 0
        Dim fresh As Boolean = False
        While count > 0
            If current Is Nothing Then Exit While
            ' A read of 0 means the current instance has finished. It is then replaced, or reading
            ' stops.
            Dim r = current.Read(buffer, offset, count)
            If r > 0 Then
                total += r : offset += r : count -= r
                fresh = False
            Else
                ' Without looping, the partial total is returned. Later reads keep asking the
                ' finished instance.
                If Not looping Then Exit While
                ' An instance just made that reads nothing (an empty clip) would be replaced
                ' forever: the stream ends as when the factory returns Nothing.
                If fresh Then current = Nothing : Exit While
                current = factory.Invoke() ' nuova istanza
                fresh = True
                ' If the factory returns Nothing, the stream ends. current stays Nothing, so later
                ' reads return 0.
                If current Is Nothing Then Exit While
                ' Samples already written in this call are not returned when this throws.
                If Not current.WaveFormat.Equals(WaveFormat) Then _
                    Throw New InvalidOperationException(
                        "LoopingSampleProvider: WaveFormat incoerente tra le iterazioni.")
            End If
        End While

        Return total
    End Function
End Class
