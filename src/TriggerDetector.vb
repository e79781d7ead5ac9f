Imports System.Threading

''' <summary>
''' Rileva i trigger audio per la registrazione
''' </summary>
Public Class TriggerDetector

    ''' <summary>
    ''' Stati del detector
    ''' </summary>
    Public Enum DetectorState
        ''' <summary>
        ''' Flow: Idle to Armed on a loud buffer, Armed to Triggered after the arming time,
        ''' Triggered to Cooldown after the stop delay, then Cooldown to Idle or Armed.
        ''' </summary>
        Idle        ' In attesa
        Armed       ' Pronto per partire
        Triggered   ' Triggerato
        Cooldown    ' In cooldown
    End Enum

    ' ===== PARAMETRI =====
    Private ReadOnly _startThresholdLinear As Single
    Private ReadOnly _stopThresholdLinear As Single
    Private ReadOnly _stopDelayMs As Integer
    ''' <summary>
    ''' Times are wall-clock gaps between ProcessBuffer calls, not sample counts. With 20 ms
    ''' buffers the first loud buffer arms at 0 ms and the fourth consecutive one triggers (60
    ''' ms ≥ 50).
    ''' </summary>
    Private ReadOnly _armingTimeMs As Integer = 50     ' Tempo minimo prima di triggerare
    Private ReadOnly _cooldownTimeMs As Integer = 100  ' Tempo di stabilizzazione

    ' ===== STATO =====
    Private _currentState As DetectorState
    Private _stateLock As New Object

    ' ===== TIMING INTERNO =====
    Private _belowThresholdStartTime As DateTime
    Private _aboveThresholdStartTime As DateTime
    Private _cooldownStartTime As DateTime
    Private _lastProcessTime As DateTime

    ' ===== EVENTI =====
    Public Event TriggerActivated()
    Public Event TriggerReleased()

    ' ===== PROPRIETÀ =====

    Public ReadOnly Property CurrentState As DetectorState
        Get
            SyncLock _stateLock
                Return _currentState
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property IsTriggered As Boolean
        Get
            SyncLock _stateLock
                ' Cooldown still counts as triggered, although TriggerReleased has already
                ' been raised.
                Return _currentState = DetectorState.Triggered OrElse _currentState = DetectorState.Cooldown
            End SyncLock
        End Get
    End Property

    ' ===== COSTRUTTORE =====

    ''' <summary>
    ''' Crea un TriggerDetector con soglie in dB
    ''' </summary>
    ''' <param name="startThresholdDb">Soglia di avvio in dB (es. -40.0)</param>
    ''' <param name="stopThresholdDb">Soglia di arresto in dB (es. -50.0)</param>
    ''' <param name="stopDelayMs">Tempo in ms prima di rilasciare il trigger</param>
    Public Sub New(startThresholdDb As Single, stopThresholdDb As Single, stopDelayMs As Integer)
        ' Converted once; -40 dB gives 0.01 and -50 dB about 0.00316. Positive dB values give
        ' more than 1.0.
        _startThresholdLinear = DbToLinear(startThresholdDb)
        _stopThresholdLinear = DbToLinear(stopThresholdDb)
        ' Shorter delays are raised, so 30 becomes 100.
        _stopDelayMs = Math.Max(100, stopDelayMs) ' Min 100ms
        _currentState = DetectorState.Idle
        _lastProcessTime = DateTime.UtcNow
    End Sub

    ' ===== METODI PUBBLICI =====

    ''' <summary>
    ''' Processa un buffer audio per rilevare trigger
    ''' </summary>
    Public Sub ProcessBuffer(buffer() As Single, sampleCount As Integer, channels As Integer)
        ' Returns without changing state; because timing is wall-clock, the time spent here
        ' still counts at the next call.
        If buffer Is Nothing OrElse sampleCount <= 0 Then Exit Sub

        ' Calcola il livello di picco dell'audio
        Dim peakLevel = CalculatePeakLevel(buffer, sampleCount)

        Dim currentTime = DateTime.UtcNow
        Dim triggerActivated = False
        Dim triggerReleased = False

        SyncLock _stateLock
            Select Case _currentState

                Case DetectorState.Idle
                    ' Aspetta soglia iniziale
                    If peakLevel >= _startThresholdLinear Then
                        _currentState = DetectorState.Armed
                        _aboveThresholdStartTime = currentTime
                    End If

                Case DetectorState.Armed
                    ' Aspetta tempo arming prima di triggerare
                    If peakLevel >= _startThresholdLinear Then
                        ' One quiet buffer while Armed sends the state back to Idle, which
                        ' restarts the arming time.
                        Dim timeAbove = (currentTime - _aboveThresholdStartTime).TotalMilliseconds
                        If timeAbove >= _armingTimeMs Then
                            _currentState = DetectorState.Triggered
                            triggerActivated = True
                        End If
                    Else
                        ' Rumore momentaneo, torna a Idle
                        _currentState = DetectorState.Idle
                    End If

                ' A level at or above the stop threshold keeps the trigger and cancels the
                ' stop timer, even when it is below the start threshold.
                Case DetectorState.Triggered
                    ' Durante trigger, monitora quando scende sotto soglia di stop
                    If peakLevel < _stopThresholdLinear Then
                        ' Avvia timer stop se non già attivo
                        If _belowThresholdStartTime = Nothing Then
                            ' Nothing is DateTime.MinValue and means the timer is not running.
                            ' The first quiet buffer only starts the timer; release needs a
                            ' later buffer at least the stop delay after it.
                            _belowThresholdStartTime = currentTime
                        ElseIf (currentTime - _belowThresholdStartTime).TotalMilliseconds >= _stopDelayMs Then
                            ' Abbastanza tempo sotto soglia → rilascia
                            _currentState = DetectorState.Cooldown
                            _cooldownStartTime = currentTime
                            _belowThresholdStartTime = Nothing
                            triggerReleased = True
                        End If
                    Else
                        ' Rumore risorto, annulla timer stop
                        _belowThresholdStartTime = Nothing
                    End If

                Case DetectorState.Cooldown
                    ' Aspetta cooldown prima di tornare a Idle
                    If (currentTime - _cooldownStartTime).TotalMilliseconds >= _cooldownTimeMs Then
                        ' Risolto, controlla se siamo ripartiti
                        If peakLevel >= _startThresholdLinear Then
                            ' Sound after the cooldown re-arms instead of triggering, so the
                            ' arming time applies again.
                            _currentState = DetectorState.Armed
                            _aboveThresholdStartTime = currentTime
                        Else
                            _currentState = DetectorState.Idle
                        End If
                    End If

            End Select

            _lastProcessTime = currentTime
        End SyncLock

        ' Lancia eventi fuori dalla lock
        If triggerActivated Then
            ' Events are raised after the lock is released and on the caller's thread; at most
            ' one of the two fires per call.
            RaiseEvent TriggerActivated()
        End If
        If triggerReleased Then
            RaiseEvent TriggerReleased()
        End If
    End Sub

    ' ===== METODI PRIVATI =====

    ''' <summary>
    ''' Calcola il livello di picco dell'audio (valore assoluto massimo)
    ''' </summary>
    Private Function CalculatePeakLevel(buffer() As Single, sampleCount As Integer) As Single
        Dim maxLevel As Single = 0.0F

        ' Reads the first sampleCount values, so sampleCount must not exceed the buffer
        ' length. Interleaved channels are scanned together and channels is not used.
        For i As Integer = 0 To sampleCount - 1
            Dim sample = Math.Abs(buffer(i))
            If sample > maxLevel Then
                maxLevel = sample
            End If
        Next

        Return maxLevel
    End Function

    ''' <summary>
    ''' Converte dB in scala lineare (0.0-1.0)
    ''' </summary>
    Private Shared Function DbToLinear(db As Single) As Single
        ' dBFS @ 0 dBFS = 1.0 linear
        ' 0 dBFS = 20 * log10(1.0)
        ' dB = 20 * log10(linear)
        ' linear = 10 ^ (dB / 20)
        Return CSng(10 ^ (db / 20.0))
    End Function

    ''' <summary>
    ''' Converte scala lineare in dB
    ''' </summary>
    Public Shared Function LinearToDb(linear As Single) As Single
        ' Only zero or negative input is floored; 0.000001 still gives -120 dB.
        If linear <= 0 Then Return -90.0F ' Floor
        Return 20 * CSng(Math.Log10(linear))
    End Function

    ''' <summary>
    ''' Reset del detector
    ''' </summary>
    Public Sub Reset()
        SyncLock _stateLock
            ' Returns to Idle without raising TriggerReleased, even if it was triggered.
            _currentState = DetectorState.Idle
            _belowThresholdStartTime = Nothing
            _aboveThresholdStartTime = Nothing
            _cooldownStartTime = Nothing
        End SyncLock
    End Sub

    ''' <summary>
    ''' Forza il trigger a Triggered (per test)
    ''' </summary>
    Public Sub ForceTriggered()
        SyncLock _stateLock
            ' Raises no TriggerActivated event.
            _currentState = DetectorState.Triggered
            _belowThresholdStartTime = Nothing
        End SyncLock
    End Sub

End Class
