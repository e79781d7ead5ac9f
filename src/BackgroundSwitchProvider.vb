Imports NAudio.Wave

''' <summary>
''' Sample provider per background audio.
''' Quando abilitato, passa i sample dalla sorgente background.
''' Quando disabilitato, passa silenzio.
''' </summary>
Friend Class BackgroundSwitchProvider
    Implements ISampleProvider

    ''' <summary>
    ''' Silence is returned until SetBackgroundSource is called.
    ''' </summary>
    Private ReadOnly _waveFormat As WaveFormat
    Private _backgroundSource As ISampleProvider = Nothing
    Private _isActive As Boolean = False

    Public Sub New(format As WaveFormat)
        _waveFormat = format
    End Sub

    Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
        Get
            Return _waveFormat
        End Get
    End Property

    ''' <summary>
    ''' Imposta la sorgente background
    ''' </summary>
    Public Sub SetBackgroundSource(source As ISampleProvider)
        _backgroundSource = source
        _isActive = True
    End Sub

    ''' <summary>
    ''' Disabilita il background (passa silenzio)
    ''' </summary>
    Public Sub Disable()
        _isActive = False
    End Sub

    Public Function Read(buffer As Single(), offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
        ' Disabled or sourceless, it fills the requested range with silence and reports the full
        ' count, so readers always get a complete buffer.
        If Not _isActive OrElse _backgroundSource Is Nothing Then
            Array.Clear(buffer, offset, count)
            Return count
        End If

        ' Once active, a short read from the source is passed on unchanged.
        Return _backgroundSource.Read(buffer, offset, count)
    End Function

End Class
