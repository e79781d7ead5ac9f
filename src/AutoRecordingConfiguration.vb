''' <summary>
''' Holds the auto-recording settings: operating mode, trigger source, a start and stop pair of dB
''' thresholds, stop delay, pre-roll, inactivity timeout and several behaviour flags. The
''' constructor applies the defaults. LoadFromSettings then overwrites them from My.Settings,
''' clamping numeric values to fixed ranges, and SaveToSettings writes them back as enum names and
''' raw numbers before calling My.Settings.Save. The three presets change a subset of the properties
''' in place, while IsValid and GetValidationError apply the same range and ordering checks, one as
''' a flag and one as a message.
''' </summary>
Public Class AutoRecordingConfiguration

    ''' <summary>
    ''' Modalità operative dell'auto-recording
    ''' </summary>
    Public Enum Mode
        Disabled    ' Funzione OFF
        AutoStart   ' Auto-start: avvia quando rileva audio
        AutoPause   ' Auto-pause: pausa solo quando registrando
    End Enum

    ''' <summary>
    ''' Come si avvia la registrazione dopo la rilevazione vocale
    ''' </summary>
    Public Enum StartBehavior
        Manual    ' L'utente deve premere manualmente il pulsante Start
        Automatic ' La registrazione si avvia automaticamente
    End Enum

    ''' <summary>
    ''' Sorgente audio per triggering
    ''' </summary>
    Public Enum TriggerSource
        Mic         ' Microfono principale
        LoopbackOnly ' Solo loopback
        Both        ' Mic + Loopback
        AnyMic      ' Qualsiasi microfono dei mixer
    End Enum

    ' ═══════════════════════════════════════════════════════════════════════
    ' PROPRIETÀ PRINCIPALI
    ' ═══════════════════════════════════════════════════════════════════════

    Public Property CurrentMode As Mode
    ''' <summary>
    ''' Stored in My.Settings as the enum name; on load any unrecognised text falls back to Mic.
    ''' </summary>
    Public Property TriggerSourceType As TriggerSource

    ' Soglie volume (dB)
    Public Property StartThresholdDb As Single  ' Soglia per START
    ''' <summary>
    ''' Must stay strictly below StartThresholdDb: IsValid rejects equal or inverted pairs, such as
    ''' start -40 with stop -40.
    ''' </summary>
    Public Property StopThresholdDb As Single   ' Soglia per STOP (isteresi)

    ' Temporizzazioni (ms)
    Public Property StopDelayMs As Integer        ' Delay prima di STOP
    ''' <summary>
    ''' Clamped to 0-2000 ms on load, and IsValid checks against the same range.
    ''' </summary>
    Public Property PreRollMs As Integer         ' Buffer pre-trigger

    ' Comportamento
    Public Property EnableAnnouncements As Boolean
    Public Property PlayTriggerSound As Boolean
    ''' <summary>
    ''' The voice and sensitive presets set this True; the music preset sets it False.
    ''' </summary>
    Public Property DisableInSchedules As Boolean  ' Disabilita dentro registrazioni schedulate

    ' Modalità di avvio dopo trigger
    Public Property StartBehaviorMode As StartBehavior

    ' Timeout inattività (minuti)
    Public Property InactivityTimeoutMinutes As Integer

    ' ═══════════════════════════════════════════════════════════════════════
    ' COSTRUTTORI
    ' ═══════════════════════════════════════════════════════════════════════

    Public Sub New()
        ' Every instance starts from the defaults, so Clone and any caller that skips
        ' LoadFromSettings still get in-range values.
        SetDefaults()
    End Sub

    ' ═══════════════════════════════════════════════════════════════════════
    ' DEFAULTS
    ' ═══════════════════════════════════════════════════════════════════════

    Public Sub SetDefaults()
        ' These defaults pass IsValid: start -40 dB is above stop -50 dB and every value lies
        ' inside its checked range.
        CurrentMode = Mode.Disabled
        TriggerSourceType = TriggerSource.Mic
        StartThresholdDb = -40.0F
        StopThresholdDb = -50.0F
        StopDelayMs = 2000
        PreRollMs = 500
        EnableAnnouncements = True
        PlayTriggerSound = True
        DisableInSchedules = True
        InactivityTimeoutMinutes = 10
        StartBehaviorMode = StartBehavior.Manual
    End Sub

    ' ═══════════════════════════════════════════════════════════════════════
    ' PERSISTENZA
    ' ═══════════════════════════════════════════════════════════════════════

    ''' <summary>
    ''' Carica configurazione da My.Settings
    ''' </summary>
    Public Sub LoadFromSettings()
        ' An exception not caught by the inner blocks reaches the outer catch, which calls
        ' SetDefaults, so a failed load leaves defaults rather than a mix of loaded and old
        ' values.
        Try
            ' Mode
            Select Case My.Settings.AutoRecMode.ToUpperInvariant()
                Case "AUTOSTART" : CurrentMode = Mode.AutoStart
                Case "AUTOPAUSE" : CurrentMode = Mode.AutoPause
                ' Matching ignores case through ToUpperInvariant; empty or unrecognised text turns
                ' the feature off instead of failing.
                Case Else : CurrentMode = Mode.Disabled
            End Select

            ' Trigger source
            Select Case My.Settings.AutoRecTriggerSource.ToUpperInvariant()
                Case "LOOPBACKONLY" : TriggerSourceType = TriggerSource.LoopbackOnly
                Case "BOTH" : TriggerSourceType = TriggerSource.Both
                Case "ANYMIC" : TriggerSourceType = TriggerSource.AnyMic
                ' Any unmatched value selects the main microphone.
                Case Else : TriggerSourceType = TriggerSource.Mic
            End Select

            ' Soglie e timing
            StartThresholdDb = ValidateThreshold(My.Settings.AutoRecStartThresholdDb, -40.0F)
            ' Each threshold is clamped on its own, so the start-above-stop rule is not enforced
            ' here: stored values -65 and -70 both become -60, which IsValid then rejects.
            StopThresholdDb = ValidateThreshold(My.Settings.AutoRecStopThresholdDb, -50.0F)
            ' Delays outside 100-10000 ms snap to the nearer limit, so a stored 50 loads as 100.
            StopDelayMs = ValidateDelay(My.Settings.AutoRecStopDelayMs, 2000)
            ' Pre-roll is clamped to 0-2000 ms, so a stored 5000 loads as 2000.
            PreRollMs = ValidatePreRoll(My.Settings.AutoRecPreRollMs, 500)

            ' Comportamento
            EnableAnnouncements = My.Settings.AutoRecEnableAnnouncements
            PlayTriggerSound = My.Settings.AutoRecPlayTriggerSound
            DisableInSchedules = My.Settings.AutoRecDisableInSchedules

            ' Timeout inattività (usa My.Settings dedicato)
            Try
                ' Own Try block: a failure reading this one setting yields 10 minutes instead of
                ' resetting every other value through the outer catch.
                InactivityTimeoutMinutes = My.Settings.AutoRecInactivityTimeoutMin
                If InactivityTimeoutMinutes < 1 Then InactivityTimeoutMinutes = 1
                ' Clamped to 1-60 minutes, so 0 becomes 1 and 90 becomes 60.
                If InactivityTimeoutMinutes > 60 Then InactivityTimeoutMinutes = 60
            Catch
                InactivityTimeoutMinutes = 10
            End Try

            ' Modalità di avvio
            Dim behaviorStr As String = ""
            ' A read failure counts as Manual, and so does any text other than Automatic, which is
            ' compared ignoring case.
            Try : behaviorStr = My.Settings.AutoRecStartBehavior : Catch : behaviorStr = "Manual" : End Try
            If String.Equals(behaviorStr, "Automatic", StringComparison.OrdinalIgnoreCase) Then
                StartBehaviorMode = StartBehavior.Automatic
            Else
                StartBehaviorMode = StartBehavior.Manual
            End If

            ' Logged only after every value is assigned, so it shows the final clamped state.
            Logger.Info($"Config caricata: Mode={CurrentMode}, StartBehavior={StartBehaviorMode}, " &
                       $"StartThreshold={StartThresholdDb}dB, StopThreshold={StopThresholdDb}dB, " &
                       $"StopDelay={StopDelayMs}ms, PreRoll={PreRollMs}ms, Timeout={InactivityTimeoutMinutes}min", "AutoRecConfig")

        Catch ex As Exception
            Logger.Error($"Errore caricamento config auto-rec: {ex.Message}", "AutoRec")
            SetDefaults()
        End Try
    End Sub

    ''' <summary>
    ''' Salva configurazione in My.Settings
    ''' </summary>
    Public Sub SaveToSettings()
        ' Writes the same names LoadFromSettings matches, so a save followed by a load restores
        ' every enum value.
        Try
            ' Mode
            Select Case CurrentMode
                Case Mode.AutoStart : My.Settings.AutoRecMode = "AutoStart"
                Case Mode.AutoPause : My.Settings.AutoRecMode = "AutoPause"
                Case Else : My.Settings.AutoRecMode = "Disabled"
            End Select

            ' Trigger source
            Select Case TriggerSourceType
                Case TriggerSource.LoopbackOnly : My.Settings.AutoRecTriggerSource = "LoopbackOnly"
                Case TriggerSource.Both : My.Settings.AutoRecTriggerSource = "Both"
                Case TriggerSource.AnyMic : My.Settings.AutoRecTriggerSource = "AnyMic"
                Case Else : My.Settings.AutoRecTriggerSource = "Mic"
            End Select

            ' Modalità di avvio
            Select Case StartBehaviorMode
                Case StartBehavior.Automatic : My.Settings.AutoRecStartBehavior = "Automatic"
                Case Else : My.Settings.AutoRecStartBehavior = "Manual"
            End Select

            ' Soglie e timing
            My.Settings.AutoRecStartThresholdDb = StartThresholdDb
            ' Thresholds and timings are written as they are, without clamping or IsValid;
            ' out-of-range values are only corrected on the next load.
            My.Settings.AutoRecStopThresholdDb = StopThresholdDb
            My.Settings.AutoRecStopDelayMs = StopDelayMs
            My.Settings.AutoRecPreRollMs = PreRollMs

            ' Comportamento
            My.Settings.AutoRecEnableAnnouncements = EnableAnnouncements
            My.Settings.AutoRecPlayTriggerSound = PlayTriggerSound
            My.Settings.AutoRecDisableInSchedules = DisableInSchedules

            ' Timeout inattività
            Try
                ' Isolated as in LoadFromSettings: a failure here is logged and the remaining
                ' values are still saved.
                My.Settings.AutoRecInactivityTimeoutMin = InactivityTimeoutMinutes
            Catch ex As Exception
                Logger.Error($"Errore salvataggio timeout inattività: {ex.Message}", "AutoRecConfig")
            End Try

            ' The assignments above stay in the in-memory settings object until this call persists
            ' them.
            My.Settings.Save()

            Logger.Info($"Config salvata: Mode={CurrentMode}, StartBehavior={StartBehaviorMode}, " &
                       $"StartThreshold={StartThresholdDb}dB, StopThreshold={StopThresholdDb}dB, " &
                       $"StopDelay={StopDelayMs}ms, PreRoll={PreRollMs}ms, Timeout={InactivityTimeoutMinutes}min", "AutoRecConfig")

        Catch ex As Exception
            Logger.Error($"Errore salvataggio config auto-rec: {ex.Message}", "AutoRec")
            ' Unlike LoadFromSettings, errors are rethrown after logging, so callers must handle a
            ' failed save.
            Throw
        End Try
    End Sub

    ' ═══════════════════════════════════════════════════════════════════════
    ' VALIDATION
    ' ═══════════════════════════════════════════════════════════════════════

    Private Function ValidateThreshold(value As Single, fallback As Single) As Single
        ' Range valido: -60 dB a -10 dB
        If value < -60.0F Then Return -60.0F
        ' Values outside the range snap to the nearer limit, so -75 returns -60 and 0 returns -10;
        ' values inside pass through unchanged.
        If value > -10.0F Then Return -10.0F
        Return value
    End Function

    ''' <summary>
    ''' Clamps to the same 100-10000 ms range that IsValid checks for StopDelayMs.
    ''' </summary>
    Private Function ValidateDelay(value As Integer, fallback As Integer) As Integer
        ' Range valido: 100 ms a 10000 ms
        If value < 100 Then Return 100
        If value > 10000 Then Return 10000
        Return value
    End Function

    ''' <summary>
    ''' Clamps to 0-2000 ms, matching the pre-roll range in IsValid.
    ''' </summary>
    Private Function ValidatePreRoll(value As Integer, fallback As Integer) As Integer
        ' Range valido: 0 ms a 2000 ms
        If value < 0 Then Return 0
        If value > 2000 Then Return 2000
        Return value
    End Function

    ' ═══════════════════════════════════════════════════════════════════════
    ' PRESET
    ' ═══════════════════════════════════════════════════════════════════════

    ''' <summary>
    ''' Preset per rilevazione vocale
    ''' </summary>
    Public Sub ApplyVoicePreset()
        ' Like the other two presets, this leaves StartBehaviorMode and InactivityTimeoutMinutes
        ' untouched, and nothing is persisted until SaveToSettings is called.
        CurrentMode = Mode.AutoStart
        TriggerSourceType = TriggerSource.Mic
        ' Leaves a 5 dB gap to the -50 dB stop threshold, which passes IsValid.
        StartThresholdDb = -45.0F
        StopThresholdDb = -50.0F
        StopDelayMs = 1500
        PreRollMs = 300
        EnableAnnouncements = True
        PlayTriggerSound = True
        DisableInSchedules = True
    End Sub

    ''' <summary>
    ''' Preset per musica (sia MixApp o Loopback)
    ''' </summary>
    Public Sub ApplyMusicPreset()
        CurrentMode = Mode.AutoStart
        ' Combined with a -35 dB start, the 10 dB gap to -45 is the widest of the three presets.
        TriggerSourceType = TriggerSource.AnyMic
        StartThresholdDb = -35.0F
        StopThresholdDb = -45.0F
        StopDelayMs = 3000         ' Più tempo per pause musicali
        PreRollMs = 800            ' Cattura meglio l'inizio
        EnableAnnouncements = False
        PlayTriggerSound = True
        ' Only this preset sets DisableInSchedules to False.
        DisableInSchedules = False
    End Sub

    ''' <summary>
    ''' Preset ultra-sensibile
    ''' </summary>
    Public Sub ApplySensitivePreset()
        CurrentMode = Mode.AutoStart
        TriggerSourceType = TriggerSource.Mic
        ' With -55 and -60, the stop threshold sits at the lowest value ValidateThreshold and
        ' IsValid allow.
        StartThresholdDb = -55.0F
        StopThresholdDb = -60.0F
        StopDelayMs = 2500
        PreRollMs = 1000
        EnableAnnouncements = True
        PlayTriggerSound = False
        DisableInSchedules = True
    End Sub

    ' ═══════════════════════════════════════════════════════════════════════
    ' HELPERS
    ' ═══════════════════════════════════════════════════════════════════════

    Public Function IsValid() As Boolean
        ' Verifica che soglia START > soglia STOP
        If StartThresholdDb <= StopThresholdDb Then Return False

        ' Verifica range soglie
        If StartThresholdDb < -60.0F OrElse StartThresholdDb > -10.0F Then Return False
        ' Both thresholds share the -60 to -10 dB range that ValidateThreshold clamps to on load.
        If StopThresholdDb < -60.0F OrElse StopThresholdDb > -10.0F Then Return False

        ' Verifica delay
        If StopDelayMs < 100 OrElse StopDelayMs > 10000 Then Return False

        ' Verifica pre-roll
        If PreRollMs < 0 OrElse PreRollMs > 2000 Then Return False

        ' Verifica timeout
        If InactivityTimeoutMinutes < 1 OrElse InactivityTimeoutMinutes > 60 Then Return False

        ' Reached only when every check passes; GetValidationError returns an empty string in
        ' exactly the same case.
        Return True
    End Function

    ''' <summary>
    ''' Mirrors IsValid check for check but returns the message for the first failure only, so start
    ''' -70 with stop -65 reports the ordering message, not the range one.
    ''' </summary>
    Public Function GetValidationError() As String
        If StartThresholdDb <= StopThresholdDb Then
            Return "La soglia di avvio deve essere maggiore della soglia di stop"
        End If
        If StartThresholdDb < -60.0F OrElse StartThresholdDb > -10.0F Then
            Return "Soglia avvio deve essere tra -60 e -10 dB"
        End If
        If StopThresholdDb < -60.0F OrElse StopThresholdDb > -10.0F Then
            Return "Soglia stop deve essere tra -60 e -10 dB"
        End If
        If StopDelayMs < 100 OrElse StopDelayMs > 10000 Then
            Return "Ritardo stop deve essere tra 100 e 10000 ms"
        End If
        If PreRollMs < 0 OrElse PreRollMs > 2000 Then
            Return "Pre-roll deve essere tra 0 e 2000 ms"
        End If
        If InactivityTimeoutMinutes < 1 OrElse InactivityTimeoutMinutes > 60 Then
            Return "Timeout inattività deve essere tra 1 e 60 minuti"
        End If
        ' An empty string signals that every check passed.
        Return ""
    End Function

    ''' <summary>
    ''' New runs SetDefaults first, then the initializer overwrites all eleven properties; all are
    ''' value types, so the copy shares no state with the original.
    ''' </summary>
    Public Function Clone() As AutoRecordingConfiguration
        Return New AutoRecordingConfiguration() With {
            .CurrentMode = Me.CurrentMode,
            .TriggerSourceType = Me.TriggerSourceType,
            .StartThresholdDb = Me.StartThresholdDb,
            .StopThresholdDb = Me.StopThresholdDb,
            .StopDelayMs = Me.StopDelayMs,
            .PreRollMs = Me.PreRollMs,
            .EnableAnnouncements = Me.EnableAnnouncements,
            .PlayTriggerSound = Me.PlayTriggerSound,
            .DisableInSchedules = Me.DisableInSchedules,
            .StartBehaviorMode = Me.StartBehaviorMode,
            .InactivityTimeoutMinutes = Me.InactivityTimeoutMinutes
        }
    End Function

End Class
