Imports System.Threading

''' <summary>
''' Buffer circolare thread-safe per audio management
''' Memorizza ultimi N secondi di audio senza crescita illimitata
''' Supporta pre-roll audio (buffer prima del trigger)
''' </summary>
Public Class CircularAudioBuffer

    Private ReadOnly _buffer As Single()
    Private ReadOnly _capacity As Integer
    Private _writePosition As Integer
    ''' <summary>
    ''' Declared as Long so the running total can pass Integer.MaxValue on long sessions. It is
    ''' compared with _capacity to tell whether the buffer has wrapped.
    ''' </summary>
    Private _samplesWritten As Long

    ' Sincronizzazione thread-safe
    Private ReadOnly _lock As New Object()

    ''' <summary>Capacità totale del buffer in campioni</summary>
    Public ReadOnly Property Capacity As Integer
        Get
            Return _capacity
        End Get
    End Property

    ''' <summary>Campioni scritti totali (wraparound)</summary>
    Public ReadOnly Property TotalSamplesWritten As Long
        Get
            SyncLock _lock
                Return _samplesWritten
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Crea un buffer circolare per memorizzare audio
    ''' </summary>
    ''' <param name="durationMs">Durata in millisecondi (es. 500 = 0.5 secondi)</param>
    ''' <param name="sampleRate">Sample rate (es. 48000)</param>
    ''' <param name="channels">Canali (1=mono, 2=stereo)</param>
    Public Sub New(durationMs As Integer, sampleRate As Integer, channels As Integer)
        If durationMs <= 0 Then Throw New ArgumentException("Duration must be positive", NameOf(durationMs))
        If sampleRate <= 0 Then Throw New ArgumentException("Sample rate must be positive", NameOf(sampleRate))
        If channels <= 0 Then Throw New ArgumentException("Channels must be positive", NameOf(channels))

        ' Calcola capacità
        _capacity = CInt(Math.Ceiling(durationMs / 1000.0 * sampleRate)) * channels
        _buffer = New Single(_capacity - 1) {}
        _writePosition = 0
        _samplesWritten = 0

        Logger.Info($"CircularAudioBuffer created: {durationMs}ms, {sampleRate}Hz, {channels}ch = {_capacity} samples", "CircularBuffer")
    End Sub

    ''' <summary>
    ''' Scrive campioni nel buffer circolare
    ''' Se il buffer è pieno, sovrascrive i vecchi campioni
    ''' </summary>
    Public Sub Write(samples As Single(), offset As Integer, count As Integer)
        If samples Is Nothing Then Throw New ArgumentNullException(NameOf(samples))
        If offset < 0 Then Throw New ArgumentOutOfRangeException(NameOf(offset))
        If count < 0 Then Throw New ArgumentOutOfRangeException(NameOf(count))
        If offset + count > samples.Length Then Throw New ArgumentException("Offset + count exceeds array length")

        SyncLock _lock
            Dim remaining = count
            Dim srcOffset = offset

            ' Writing more than the capacity loops and overwrites. Only the last _capacity samples
            ' remain.
            While remaining > 0
                Dim spaceToEnd = _capacity - _writePosition
                Dim toWrite = Math.Min(remaining, spaceToEnd)

                Array.Copy(samples, srcOffset, _buffer, _writePosition, toWrite)
                ' Mod returns the position to 0 exactly when the end is reached.
                _writePosition = (_writePosition + toWrite) Mod _capacity
                srcOffset += toWrite
                remaining -= toWrite
                _samplesWritten += toWrite
            End While
        End SyncLock
    End Sub

    ''' <summary>
    ''' Estrae tutti gli ultimi campioni disponibili senza svuotare il buffer
    ''' Il buffer rimane valido per scritture successive
    ''' </summary>
    ''' <returns>Array ordinato cronologicamente (dal più vecchio al più recente)</returns>
    Public Function Flush() As Single()
        SyncLock _lock
            Dim available = CInt(Math.Min(_samplesWritten, _capacity))
            If available = 0 Then Return {}

            Dim result(available - 1) As Single

            ' Before the first wrap, data starts at index 0. After a wrap, the oldest sample sits
            ' at _writePosition. For example, with capacity 8 and position 3, the result is [3..7]
            ' then [0..2].
            If _samplesWritten < _capacity Then
                ' Buffer non ancora "pieno", campioni in ordine normale
                Array.Copy(_buffer, 0, result, 0, available)
            Else
                ' Buffer pieno, dobbiamo riordinarli circolarmente
                ' Il più vecchio è in _writePosition, fino a _capacity
                ' Poi da 0 a _writePosition-1
                Dim firstPartSize = _capacity - _writePosition
                Array.Copy(_buffer, _writePosition, result, 0, firstPartSize)

                ' When the position is 0, the first copy already covered the whole buffer.
                If _writePosition > 0 Then
                    Array.Copy(_buffer, 0, result, firstPartSize, _writePosition)
                End If
            End If

            Return result
        End SyncLock
    End Function

    ''' <summary>
    ''' Estrae ultimi N millisecondi di audio
    ''' Utile per il pre-roll
    ''' </summary>
    ''' <param name="durationMs">Durata in millisecondi</param>
    ''' <param name="sampleRate">Sample rate del buffer</param>
    ''' <param name="channels">Canali del buffer</param>
    ''' <returns>Campioni estratti cronologicamente</returns>
    Public Function FlushLast(durationMs As Integer, sampleRate As Integer, channels As Integer) As Single()
        ' This count uses the caller's rate and channels. They must match the constructor's values
        ' for the duration to come out right.
        Dim samplesNeeded = CInt(Math.Ceiling(durationMs / 1000.0 * sampleRate)) * channels

        SyncLock _lock
            Dim available = CInt(Math.Min(_samplesWritten, _capacity))
            Dim toExtract = Math.Min(samplesNeeded, available)

            If toExtract = 0 Then Return {}

            ' Estrai tutto e restituisci solo gli ultimi toExtract campioni
            Dim all = FlushInternal()

            If all.Length <= toExtract Then Return all

            ' Prendi solo gli ultimi toExtract campioni
            Dim result(toExtract - 1) As Single
            Array.Copy(all, all.Length - toExtract, result, 0, toExtract)
            Return result
        End SyncLock
    End Function

    ''' <summary>
    ''' Estrae tutto (senza lock) - privato
    ''' </summary>
    Private Function FlushInternal() As Single()
        Dim available = CInt(Math.Min(_samplesWritten, _capacity))
        If available = 0 Then Return {}

        Dim result(available - 1) As Single

        If _samplesWritten < _capacity Then
            ' Buffer non ancora "pieno", campioni in ordine normale
            Array.Copy(_buffer, 0, result, 0, available)
        Else
            ' Buffer pieno, dobbiamo riordinarli circolarmente
            Dim firstPartSize = _capacity - _writePosition
            Array.Copy(_buffer, _writePosition, result, 0, firstPartSize)

            If _writePosition > 0 Then
                Array.Copy(_buffer, 0, result, firstPartSize, _writePosition)
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Svuota il buffer senza estrarre i dati
    ''' </summary>
    Public Sub Clear()
        SyncLock _lock
            ' Reads depend only on _samplesWritten. Resetting it already hides old audio, and
            ' zeroing also removes it from memory.
            Array.Clear(_buffer, 0, _buffer.Length)
            _writePosition = 0
            _samplesWritten = 0
        End SyncLock
    End Sub

    ''' <summary>
    ''' Percentuale di riempimento (0.0 - 100.0)
    ''' </summary>
    Public Function GetFillPercentage() As Single
        SyncLock _lock
            If _capacity = 0 Then Return 0
            Dim samplesAvailable = Math.Min(_samplesWritten, _capacity)
            Return CSng(samplesAvailable) / CSng(_capacity) * 100.0F
        End SyncLock
    End Function

    ''' <summary>
    ''' Ottiene la durata corrente del buffer in millisecondi
    ''' </summary>
    Public Function GetDurationMs(sampleRate As Integer, channels As Integer) As Integer
        SyncLock _lock
            ' Secondi = campioni per canale / sample rate
            Dim samplesPerChannel = Math.Min(_samplesWritten, _capacity) \ channels
            Return CInt(samplesPerChannel / sampleRate * 1000)
        End SyncLock
    End Function

    ''' <summary>
    ''' Verifica se il buffer è pieno
    ''' </summary>
    Public ReadOnly Property IsFull As Boolean
        Get
            SyncLock _lock
                Return _samplesWritten >= _capacity
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Verifica se il buffer è vuoto
    ''' </summary>
    Public ReadOnly Property IsEmpty As Boolean
        Get
            SyncLock _lock
                Return _samplesWritten = 0
            End SyncLock
        End Get
    End Property

End Class
