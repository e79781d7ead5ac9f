Namespace AudioFx
    ''' <summary>
    ''' The buffer is interleaved, so one call covers frames × channels values; 480 stereo frames
    ''' are 960 floats. Configure is called before processing.
    ''' </summary>
    Public Interface IFxProcessor
        ' Chiamato a setup sorgente (rate/channels noti).
        Sub Configure(ByVal sampleRate As Integer, ByVal channels As Integer)

        ' Abilita/disabilita runtime.
        Sub UpdateEnabled(ByVal enabled As Boolean)

        ' Rilegge i parametri dalle Settings (thread-safe lato chiamante).
        Sub UpdateFromSettings()

        ' Applica l'FX allo stesso buffer in-place.
        ' frames = numero di frame nel buffer (per canali intrecciati),
        ' channels = canali dell'uscita (1 o 2).
        Sub ProcessInPlace(ByVal buffer() As Single, ByVal frames As Integer, ByVal channels As Integer)
    End Interface
End Namespace
