Imports Newtonsoft.Json
Imports System.Collections.Generic
Imports System.IO
Imports System.Text

Imports System.Windows.Forms
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports NAudio.CoreAudioApi
Imports NAudio.MediaFoundation
Imports System.Threading

''' <summary>
''' Records the main mic, optional extra mics and the render loopback into temporary WAV files, then
''' exports them mixed or separate. Capture callbacks, timer callbacks and export threads all read
''' and change these fields, as does the caller's thread.
''' </summary>
Public Class AudioEngine
    ''' <summary>
    ''' Subscribes at most once. The logCb from the first call is the one the handlers keep, and
    ''' later calls pass a different one to no effect.
    ''' </summary>
    Private Sub HookFxBus(Optional logCb As Action(Of String) = Nothing)
        If Not subscribedFxBus Then
            AddHandler FxLiveBus.FxSettingsChanged, Sub()
                                                        Try
                                                            If fx IsNot Nothing Then
                                                                fx.RefreshFromSettings()
                                                                If logCb IsNot Nothing Then logCb.Invoke("AudioEngine: FX live-refresh applicato.") ' invia all'action/log esterno
                                                            End If
                                                        Catch ex As Exception
                                                            If logCb IsNot Nothing Then logCb.Invoke("AudioEngine: errore in RefreshFromSettings -> " & ex.Message)
                                                        End Try
                                                    End Sub

            AddHandler FxLiveBus.PreviewGainsChanged, Sub()
                                                          Try
                                                              Me.RefreshPreviewGains()
                                                              If logCb IsNot Nothing Then logCb.Invoke("AudioEngine: Preview gains live-refresh applicato.")
                                                          Catch ex As Exception
                                                              If logCb IsNot Nothing Then logCb.Invoke("AudioEngine: errore in RefreshPreviewGains -> " & ex.Message)
                                                          End Try
                                                      End Sub
            ' The flag is set only after both handlers are attached, so a later call does not add
            ' duplicates.
            subscribedFxBus = True

        End If
    End Sub


    'FX
    Private fx As AudioFx.FxManager = Nothing
    'RecoveryManager
    Private currentManifest As RecoveryManager.SessionManifest = Nothing

    'Auto-rec e silence auto-stop
    Private autoRecTriggerActivated As Boolean
    ''' <summary>
    ''' Set only by detector-driven auto-pause. It separates that pause from one the user asked for.
    ''' </summary>
    Private isAutoPaused As Boolean
    Private autoPauseTriggeredByDetector As Boolean
    Private autoRecConfig As AutoRecordingConfiguration = Nothing
    Private triggerDetector As TriggerDetector = Nothing
    Private preRollBuffer As CircularAudioBuffer = Nothing
    Private isWaitingForTrigger As Boolean
    Private inactivityTimer As Threading.Timer = Nothing
    Private inactivityStartTime As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Replaced by the configured value when the detector starts. A value of 0 or less leaves the
    ''' inactivity timer off.
    ''' </summary>
    Private inactivityTimeoutMinutes As Integer = 10

    ' ====== Capture microfono principale ======
    Private micCapture As WasapiCapture
    Private loopCapture As WasapiLoopbackCapture
    Private micWriter As WaveFileWriter
    Private loopWriter As WaveFileWriter
    ''' <summary>
    ''' Guards HookFxBus against attaching the same handlers twice.
    ''' </summary>
    Private subscribedFxBus As Boolean

    ' Multi-microfono: supporto microfoni aggiuntivi
    Private additionalMicCaptures As New List(Of WasapiCapture)
    Private additionalMicWriters As New List(Of WaveFileWriter)
    Private additionalMicConfigs As New List(Of AdditionalMicConfig)
    Private additionalMicScratch As New List(Of Byte())
    ''' <summary>
    ''' Not cleared by CleanupAdditionalMicrophones, so the export methods can still find and delete
    ''' these files after the captures are gone.
    ''' </summary>
    Private additionalTempMicPaths As New List(Of String)

    ' File temporanei della sessione
    Private tempDir As String
    Private tempMicPath As String
    Private tempLoopPath As String

    ' ====== Test/Preview ======
    Private testActive As Boolean = False
    Private testMicCap As WasapiCapture
    Private testLoopCap As WasapiLoopbackCapture
    Private testMicWriter As WaveFileWriter
    Private testLoopWriter As WaveFileWriter
    Private testTempDir As String
    Private testTempMicPath As String
    Private testTempLoopPath As String
    Private testFinalPath As String
    Private testTimer As System.Timers.Timer
    Private onTestLog As Action(Of String)
    Private onTestDone As Action(Of String)

    ' ====== Preview monitor (WASAPI) con mixer ======
    Private previewMicCap As WasapiCapture
    Private previewMicBuf As BufferedWaveProvider
    Private previewOut As WasapiOut
    Private previewMixer As MixingSampleProvider
    Private previewMicVol As VolumeSampleProvider
    Private previewBgVol As VolumeSampleProvider     ' uso questo volume come fader LOOP durante la preview
    Private previewActive As Boolean = False
    Private previewMasterVol As VolumeSampleProvider

    ' ====== Preview del loopback dal device di rec (content-tracking) ======
    Private loopRecordDeviceId As String                 ' ID che ha guidato il loopback REC
    Private previewLoopCap As WasapiLoopbackCapture      ' loopback che stai ascoltando in preview
    Private previewLoopBuf As BufferedWaveProvider       ' buffer PCM del loop per il mix di preview
    Private previewLoopVol As VolumeSampleProvider       ' volume del loop nel mix di preview


    ' ====== Gain/Mute per registrazione (file sorgente) ======
    Private recMicGain As Single = 1.0F
    Private recLoopGain As Single = 1.0F
    Private micMuted As Boolean = False
    Private loopMuted As Boolean = False
    ''' <summary>
    ''' Shared by the main recording handler and the test mic handler. StartTestCapture refuses to
    ''' run during a recording, so the two never use it at once.
    ''' </summary>
    Private micScratch As Byte() = Nothing
    Private loopScratch As Byte() = Nothing

    ' ====== Mixer di preview ======
    Private previewMicCtrlBuf As BufferedWaveProvider

    ' Pre-caricamento BG in cache per l'export immediato
    Private bgCachePath As String = Nothing
    Private bgCacheLoop As Boolean = False
    Private bgCacheOffsetMs As Integer = 0
    Private bgCacheData As Single() = Nothing
    Private bgCacheWaveFormat As WaveFormat = Nothing
    Private bgPreloadTask As System.Threading.Tasks.Task = Nothing
    Private bgPreloadCts As System.Threading.CancellationTokenSource = Nothing

    ' ====== Modalità input MIC ======
    Private micInputMode As String = "Stereo" ' "Stereo" (default) oppure "Mono"

    ' Parametri runtime
    Private outputFolder As String
    ''' <summary>
    ''' Compared by prefix in GetExt and EncodeWithFFmpeg. Only an exact "WAV" selects the direct
    ''' 16-bit WAV path.
    ''' </summary>
    Private outputFormat As String ' es. "WAV / PCM", "MP3 (320 kbps)"
    Private recSaveMode As SaveMode
    Private bitrate As Integer
    ''' <summary>
    ''' Blocks a second stop or segment export while one is running. The background export threads
    ''' reset it.
    ''' </summary>
    Private stopping As Boolean
    Private recordingStartTime As DateTime
    ''' <summary>
    ''' The captures keep running while paused. Only the file-writing steps in the data handlers
    ''' read this flag.
    ''' </summary>
    Private _isPaused As Boolean = False

    ' Callback UI
    Private onLevels As Action(Of Single?, Single?) ' (micPeakDb, loopPeakDb)
    Private onLog As Action(Of String)
    Private onSpeak As Action(Of String)

    ' Evento: registrazione effettivamente partita (buffer/format pronto).
    Private onRecordingReady As Action

    Public ReadOnly Property IsPaused As Boolean
        Get
            Return _isPaused
        End Get
    End Property

    ''' <summary>
    ''' True from StartRecording until a stop path sets the captures to Nothing. This includes
    ''' waiting for a trigger, pauses, segment exports and the soft-stop tail.
    ''' </summary>
    Public ReadOnly Property IsRecording As Boolean
        Get
            Return (micCapture IsNot Nothing) OrElse (loopCapture IsNot Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Stays true until StopTestCapture's background finalization finishes, not just until the
    ''' captures stop.
    ''' </summary>
    Public ReadOnly Property IsTestCapturing As Boolean
        Get
            Return testActive
        End Get
    End Property

    ''' <summary>
    ''' Set to the target path when the test starts, before the file exists. It is reliable only
    ''' after onTestDone reports it.
    ''' </summary>
    Public ReadOnly Property LastTestFilePath As String
        Get
            Return testFinalPath
        End Get
    End Property
    ' Soglie (impostabili dalla UI)
    Public SilenceThresholdDb As Single = -50.0F
    Public SilenceDurationMs As Integer = 2000
    Public ClipThresholdDb As Single = -0.1F

    ' Stato rilevazioni
    Private micSilenceMs As Integer = 0
    Private loopSilenceMs As Integer = 0
    Private micSilent As Boolean = False
    Private loopSilent As Boolean = False
    Private micClipping As Boolean = False
    Private loopClipping As Boolean = False


    Private onRecordingDone As Action

    ' Tempo buffer “nativo” di cattura (in ms) 
    Private micBufferMs As Integer = 50
    Private loopBufferMs As Integer = 50

    Public Sub SetLevelCallback(cb As Action(Of Single?, Single?))
        onLevels = cb
    End Sub

    ''' <summary>
    ''' Percent is turned into a linear gain clamped to 0..2. For example, 150 gives 1.5, 250 gives
    ''' 2.0 and -10 gives 0.
    ''' </summary>
    Public Sub SetRecordingGains(micPercent As Integer, loopPercent As Integer)
        recMicGain = NormalizeVolumePercent(micPercent)
        recLoopGain = NormalizeVolumePercent(loopPercent)
    End Sub

    ' Setters/getters per mute della registrazione
    Public Sub SetMicMute(muted As Boolean)
        micMuted = muted
        ApplyPreviewMutes() ' aggiorna anche il preview se attivo
    End Sub

    ''' <summary>
    ''' The recording mute applies from the next loop buffer. Unmuting restores the loop preview
    ''' volume from the rec gain when PreviewUseRecGains is set, otherwise from the monitor BG gain.
    ''' </summary>
    Public Sub SetLoopMute(muted As Boolean)
        loopMuted = muted
        ' mantieni la logica di preview che hai già
        If previewLoopVol IsNot Nothing Then
            If loopMuted Then
                previewLoopVol.Volume = 0.0F
            Else
                Dim usedRec As Boolean = False
                Try : usedRec = My.Settings.PreviewUseRecGains : Catch : usedRec = False : End Try
                Dim loopPercent As Integer = If(usedRec,
                My.Settings.RecLoopGainPercent,
                My.Settings.MonitorBgGainPercent)
                previewLoopVol.Volume = NormalizeVolumePercent(loopPercent)
            End If
        End If
    End Sub

    Public Sub SetBgMute(muted As Boolean)
        ' Non modifica la registrazione qui; se vuoi mute del BG solo in preview, lo gestiamo dentro il ducking

    End Sub

    Public Function IsMicMuted() As Boolean
        Return micMuted
    End Function

    Public Function IsLoopMuted() As Boolean
        Return loopMuted
    End Function

    ''' <summary>
    ''' Opens every capture and temp file for one session and starts capturing. The export happens
    ''' later, in StopRecording or in an auto-start segment release.
    ''' </summary>
    Public Sub StartRecording(micDevice As MMDevice,
                          renderDevice As MMDevice,
                          destinationFolder As String,
                          finalFormat As String,
                          mode As SaveMode,
                          selectedBitrate As Integer,
                          Optional logCb As Action(Of String) = Nothing,
                          Optional multiMicConfig As MultiMicConfiguration = Nothing,
                          Optional speakCallback As Action(Of String) = Nothing,
                          Optional readyCallback As Action = Nothing,
                          Optional doneCallback As Action = Nothing)
        ' Only one session at a time. A test capture uses its own fields and is not checked here.
        If IsRecording Then Throw New InvalidOperationException("Registrazione già in corso.")

        ' Carica auto-rec config e reset stato
        Try
            ' If the config fails to load, autoRecConfig stays Nothing. No detector is created and
            ' the session records normally.
            autoRecConfig = New AutoRecordingConfiguration()
            autoRecConfig.LoadFromSettings()
            Logger.Info($"Auto-rec config caricata: Mode={autoRecConfig.CurrentMode}", "AutoRec")
        Catch ex As Exception
            Logger.Error($"Errore caricamento auto-rec config: {ex.Message}", "AutoRec")
            autoRecConfig = Nothing
        End Try

        ' Timestamp per estensione file unificata
        recordingStartTime = DateTime.Now

        ' These checks run after the auto-rec config has been loaded. A throw here leaves that
        ' config set while nothing else has started.
        If micDevice Is Nothing Then Throw New ArgumentNullException(NameOf(micDevice))
        If renderDevice Is Nothing Then Throw New ArgumentNullException(NameOf(renderDevice))
        If String.IsNullOrWhiteSpace(destinationFolder) OrElse Not Directory.Exists(destinationFolder) Then
            Throw New DirectoryNotFoundException("Cartella di destinazione non valida.")
        End If

        outputFolder = destinationFolder
        outputFormat = finalFormat
        recSaveMode = mode
        bitrate = selectedBitrate
        onLog = logCb
        onSpeak = speakCallback
        onRecordingReady = readyCallback
        onRecordingDone = doneCallback
        ' stopping and the pause flag are reset so a session after a failed stop can still write.
        stopping = False
        _isPaused = False

        ' Carica la modalità input dal Setting (puoi salvarla da Settings.Designer rapido)
        Try
            ' An unreadable or blank setting falls back to stereo.
            micInputMode = My.Settings.MicInputMode
            If String.IsNullOrWhiteSpace(micInputMode) Then micInputMode = "Stereo"
        Catch
            micInputMode = "Stereo"
        End Try

        ' MediaFoundation serve per export lossy
        Try : MediaFoundationApi.Startup() : Catch : End Try

        ' Memorizza l'ID del device di render (UNA VOLTA)
        loopRecordDeviceId = renderDevice.ID

        ' Prepara directory temporanea
        Dim ts = DateTime.Now.ToString("yyyyMMdd_HHmmss")
        ' The name combines the time to the second and the process id. Two starts in the same
        ' second from one process share this folder.
        tempDir = Path.Combine(Path.GetTempPath(), $"MiriLor_{ts}_{Process.GetCurrentProcess().Id}")
        Directory.CreateDirectory(tempDir)
        tempMicPath = Path.Combine(tempDir, "mic.wav")
        tempLoopPath = Path.Combine(tempDir, "loop.wav")

        ' Crea recovery manifest per crash recovery
        Try
            ' If the manifest cannot be created, the session still records but has no
            ' crash-recovery data.
            currentManifest = RecoveryManager.CreateManifest(
                tempDir, tempMicPath, tempLoopPath, destinationFolder, finalFormat, selectedBitrate, mode, False)
            If currentManifest IsNot Nothing Then
                If logCb IsNot Nothing Then logCb.Invoke("Recovery: manifest creato in " & tempDir)
            End If
        Catch ex As Exception
            If logCb IsNot Nothing Then logCb.Invoke("Recovery: errore creazione manifest - " & ex.Message)
            currentManifest = Nothing
        End Try

        ' Microfono principale con buffer configurabile
        micCapture = New WasapiCapture(micDevice, False, micBufferMs)
        ' In auto-rec waiting mode: NON creare ancora micWriter
        If Not isWaitingForTrigger Then
            ' isWaitingForTrigger is only set further down, from the detector mode. Here it still
            ' holds its earlier value. The trigger handler creates a writer only if the field is
            ' still Nothing.
            micWriter = New WaveFileWriter(tempMicPath, micCapture.WaveFormat)
        Else
            micWriter = Nothing
            Logger.Info("Auto-rec: WaveFileWriter mic NON creato (waiting mode)", "AutoRec")
        End If
        AddHandler micCapture.DataAvailable, AddressOf Mic_DataAvailable
        AddHandler micCapture.RecordingStopped, Sub(s, a) If onLog IsNot Nothing Then onLog.Invoke("Mic principale: RecordingStopped.")

        ' Logga modalità corrente
        If logCb IsNot Nothing Then
            logCb.Invoke($"Microfono principale: modalità {micInputMode}, formato nativo: {micCapture.WaveFormat}")
        End If

        ' Setup microfoni aggiuntivi se configurati
        If multiMicConfig IsNot Nothing AndAlso multiMicConfig.IsEnabled Then
            ' Extra mics are set up after tempDir exists, because their files are created inside
            ' it.
            SetupAdditionalMicrophones(multiMicConfig, logCb)
        End If

        ' Loopback (prova dev scelto, fallback a default)

        Try
            ' Missing-method and not-supported errors fall back to the default output's loopback.
            ' Any other error aborts the start.
            loopCapture = New WasapiLoopbackCapture(renderDevice)
        Catch ex As MissingMethodException
            If onLog IsNot Nothing Then onLog.Invoke("Nota: uso il loopback del dispositivo di uscita predefinito.")
            loopCapture = New WasapiLoopbackCapture()
        Catch ex As NotSupportedException
            If onLog IsNot Nothing Then onLog.Invoke("Nota: il dispositivo selezionato non espone loopback; uso il predefinito.")
            loopCapture = New WasapiLoopbackCapture()
        Catch ex As Exception
            ' What the start has opened so far is released, so a later start is not refused.
            ForceStop()
            Throw New AudioDeviceException($"Impossibile inizializzare la cattura loopback: {ex.Message}", "Loopback", renderDevice.ID, ex)
        End Try

        If loopCapture Is Nothing Then Throw New InvalidOperationException("Loopback non disponibile.")
        ' In auto-rec waiting mode: NON creare ancora loopWriter
        If Not isWaitingForTrigger Then
            loopWriter = New WaveFileWriter(tempLoopPath, loopCapture.WaveFormat)
            If loopWriter Is Nothing Then
                Throw New InvalidOperationException("Impossibile aprire WAV temporaneo per il loopback.")
            End If
        Else
            loopWriter = Nothing
            Logger.Info("Auto-rec: WaveFileWriter loop NON creato (waiting mode)", "AutoRec")
        End If
        AddHandler loopCapture.DataAvailable, AddressOf Loop_DataAvailable
        AddHandler loopCapture.RecordingStopped, Sub(s, a) If onLog IsNot Nothing Then onLog.Invoke("Loopback: RecordingStopped.")

        ' Reset stato rilevazione
        micSilenceMs = 0
        loopSilenceMs = 0
        micSilent = False
        loopSilent = False
        micClipping = False
        loopClipping = False

        ' Determina modalità detector in base a config
        Dim detectorMode As Integer = 0 ' 0=nessuno, 1=waiting-only, 2=always-on

        If autoRecConfig IsNot Nothing Then
            Select Case autoRecConfig.CurrentMode
                Case AutoRecordingConfiguration.Mode.AutoStart
                    detectorMode = 1 ' waiting-only con buffer streaming
                    Logger.Info("Auto-rec: waiting mode attivato (AutoStart)", "AutoRec")
                Case AutoRecordingConfiguration.Mode.AutoPause
                    detectorMode = 2 ' always-on con buffer streaming
                    Logger.Info("Auto-rec: detector attivato per AutoPause", "AutoRec")
            End Select
        End If

        ' Inizializza detector e buffer continuo
        If detectorMode > 0 Then
            ' Mode 1 (AutoStart) starts in waiting mode. Mode 2 (AutoPause) records at once and
            ' uses the detector only to pause and resume.
            Try
                triggerDetector = New TriggerDetector(
                    autoRecConfig.StartThresholdDb,
                    autoRecConfig.StopThresholdDb,
                    autoRecConfig.StopDelayMs
                )
                AddHandler triggerDetector.TriggerActivated, AddressOf OnAutoRecTriggerActivated
                AddHandler triggerDetector.TriggerReleased, AddressOf OnAutoRecTriggerReleased

                ' Inizializza timer inattività
                inactivityTimeoutMinutes = autoRecConfig.InactivityTimeoutMinutes
                ' A value of 0 or less leaves the inactivity check off.
                If inactivityTimeoutMinutes > 0 Then
                    StartInactivityTimer()
                    Logger.Info($"Timer inattività avviato: {inactivityTimeoutMinutes} minuti", "AutoRec")
                End If

                ' Crea pre-roll buffer (streaming buffer) se detector attivo
                If detectorMode > 0 Then
                    ' At least 100 ms. The buffer is created for 48000 Hz stereo, whatever the
                    ' device format. For example, PreRollMs 500 holds 500 ms at that rate.
                    Dim preRollMs As Integer = Math.Max(100, autoRecConfig.PreRollMs)
                    preRollBuffer = New CircularAudioBuffer(preRollMs, 48000, 2)
                    If detectorMode = 1 Then
                        Logger.Info($"Auto-rec: pre-roll buffer creato per Auto-Start ({preRollMs}ms)", "AutoRec")
                    Else
                        Logger.Info($"Auto-rec: pre-roll buffer creato per Auto-Pause ({preRollMs}ms)", "AutoRec")
                    End If
                Else
                    preRollBuffer = Nothing
                End If

                ' Imposta stato waiting per Auto-Start
                isWaitingForTrigger = If(detectorMode = 1, True, False)
                autoRecTriggerActivated = False

                Logger.Info("Auto-rec: detector inizializzato", "AutoRec")
            Catch ex As Exception
                Logger.Error($"Errore init auto-rec: {ex.Message}", "AutoRec")
                ' On failure the session records without auto-rec, as if no mode were set.
                isWaitingForTrigger = False
                triggerDetector = Nothing
                preRollBuffer = Nothing
            End Try
        Else
            ' Nessun detector necessario
            isWaitingForTrigger = False
            triggerDetector = Nothing
            preRollBuffer = Nothing
        End If

        ' -- prendi i default dai Settings e applicali alla registrazione --
        SetRecordingGains(My.Settings.RecMicGainPercent, My.Settings.RecLoopGainPercent)

        ' Applica stato iniziale da Settings (se vuoi partire già mutati)
        Try
            ' The default mutes from Settings replace whatever mute state was set before this
            ' start.
            micMuted = My.Settings.MuteMicDefault
            loopMuted = My.Settings.MuteLoopDefault
        Catch
            micMuted = False
            loopMuted = False
        End Try

        ' Avvio catture
        Try
            ' Start order: main mic, extra mics, loopback. The manifest gets the sample rates only
            ' after all of them are running.
            micCapture.StartRecording()

            ' Avvia microfoni aggiuntivi
            For Each addMicCapture In additionalMicCaptures
                addMicCapture.StartRecording()
            Next

            loopCapture.StartRecording()

            onLog?.Invoke($"Cattura avviata. Temporanei in: {tempDir}")

            ' Aggiorna manifest con sample rates e salva
            If currentManifest IsNot Nothing Then
                currentManifest.MicSampleRate = micCapture.WaveFormat.SampleRate
                currentManifest.LoopSampleRate = loopCapture.WaveFormat.SampleRate
                RecoveryManager.SaveManifest(currentManifest)
            End If

            If additionalMicCaptures.Count > 0 Then
                onLog?.Invoke($"Multi-mic: {additionalMicCaptures.Count} microfoni aggiuntivi attivi")
            End If
        Catch ex As Exception
            ' Cleanup microfoni aggiuntivi se errore
            CleanupAdditionalMicrophones()
            ' The main captures, writers and session folder go too, and auto-start stops waiting,
            ' so a later start is not refused. The error reaches the caller as an
            ' AudioDeviceException.
            ForceStop()
            isWaitingForTrigger = False
            Throw New AudioDeviceException($"Errore avvio catture multi-mic: {ex.Message}", "MultiMic", "", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only sets the flag. The captures keep running, and unlike TogglePause there is no spoken
    ''' announcement.
    ''' </summary>
    Public Sub Pause()
        _isPaused = True

    End Sub

    Public Sub [Resume]()
        _isPaused = False

    End Sub

    ''' <summary>
    ''' Flips the pause state and announces the new state through the speak callback.
    ''' </summary>
    Public Function TogglePause() As Boolean
        _isPaused = Not _isPaused
        If _isPaused Then
            onSpeak?.Invoke(Localization.T("Say_Pause"))
        Else
            onSpeak?.Invoke(Localization.T("Say_Resume"))
        End If

        Return _isPaused
    End Function

    ''' <summary>
    ''' Configura e avvia microfoni aggiuntivi basati sulla configurazione multi-mic
    ''' </summary>
    Private Sub SetupAdditionalMicrophones(multiMicConfig As MultiMicConfiguration, logCb As Action(Of String))
        ' Any previous extra mics are released first. A mic that fails is logged and skipped while
        ' the others continue.
        Try
            ' Clean up any existing additional mics first
            CleanupAdditionalMicrophones()

            ' Get additional microphones (exclude primary)
            Dim additionalMics = multiMicConfig.GetAdditionalMics()

            ' Initialize device counter: primary is always 1, additional start from 2
            Dim deviceCounter As Integer = 2

            ' Setup each additional microphone
            For Each micConfig In additionalMics
                ' Disabled entries are skipped without using a number, so file names stay mic2,
                ' mic3 and so on among the mics in use.
                If Not micConfig.IsEnabled Then Continue For

                Try
                    ' Get the device
                    Dim device As MMDevice = Nothing
                    ' The capture device is found by exact ID among active capture endpoints. No
                    ' match skips this entry.
                    Dim enumerator As New MMDeviceEnumerator()

                    ' Find device by ID
                    For Each dev In enumerator.EnumerateAudioEndPoints(DataFlow.Capture, DeviceState.Active)
                        If dev.ID = micConfig.DeviceId Then
                            device = dev
                            Exit For
                        End If
                    Next

                    If device Is Nothing Then
                        If logCb IsNot Nothing Then
                            logCb.Invoke($"Multi-mic: dispositivo non trovato: {micConfig.DeviceName}")
                        End If
                        Continue For
                    End If

                    ' Create capture
                    Dim micCapture As New WasapiCapture(device, False, micBufferMs)

                    ' Create temp file path for this microphone FIRST (before handlers can use it)
                    Dim tempMicPath As String = Path.Combine(tempDir, $"mic{deviceCounter}.wav")
                    ' These locals have the same names as the fields and hide them inside this
                    ' loop. The main mic's fields are not touched.
                    Dim micWriter As New WaveFileWriter(tempMicPath, micCapture.WaveFormat)
                    Dim micScratch As Byte() = Nothing

                    ' Store the micIndex BEFORE AddHandler so it's captured correctly
                    Dim currentMicIndex As Integer = additionalMicCaptures.Count

                    ' Setup data handler with captured index
                    AddHandler micCapture.DataAvailable, Sub(s, e)
                                                             AdditionalMic_DataAvailable(s, e, currentMicIndex)
                                                         End Sub

                    AddHandler micCapture.RecordingStopped,
                        Sub(s, a)
                            If onLog IsNot Nothing Then onLog.Invoke($"Mic {deviceCounter}: RecordingStopped.")
                        End Sub

                    ' Store everything AFTER handler setup
                    additionalMicCaptures.Add(micCapture)
                    additionalMicWriters.Add(micWriter)
                    additionalMicConfigs.Add(micConfig)
                    additionalMicScratch.Add(micScratch)
                    additionalTempMicPaths.Add(tempMicPath)

                    ' Salva info microfono in manifest per recovery
                    Try
                        If currentManifest IsNot Nothing Then
                            Dim micRecoveryInfo As New RecoveryManager.AdditionalMicRecoveryInfo() With {
                                .TempPath = tempMicPath,
                                .DeviceId = micConfig.DeviceId,
                                .DeviceName = micConfig.DeviceName,
                                .GainPercent = micConfig.GainPercent,
                                .LatencyCompensationMs = micConfig.LatencyCompensationMs,
                                .IsMuted = micConfig.IsMuted,
                                .SampleRate = micCapture.WaveFormat.SampleRate
                            }
                            ' If saving the manifest fails, only recovery for this mic is lost.
                            ' The mic is already in the lists and records.
                            currentManifest.AdditionalMicConfigs.Add(micRecoveryInfo)
                            RecoveryManager.AddAdditionalMicPath(currentManifest, tempMicPath)
                        End If
                    Catch ex As Exception
                        If logCb IsNot Nothing Then
                            logCb.Invoke($"Recovery: errore salvataggio config mic aggiuntivo - {ex.Message}")
                        End If
                    End Try

                    ' Log final configuration
                    If logCb IsNot Nothing Then
                        logCb.Invoke($"Multi-mic {deviceCounter}: {device.FriendlyName} - Gain: {micConfig.GainPercent}% - Latenza: {micConfig.LatencyCompensationMs}ms")
                    End If

                    ' Increment device counter
                    deviceCounter += 1

                Catch ex As Exception
                    ' Log error but continue with other microphones
                    If logCb IsNot Nothing Then
                        logCb.Invoke($"Errore inizializzazione mic aggiuntivo '{micConfig.DeviceName}': {ex.Message}")
                    End If
                End Try
            Next

            ' An empty list only logs. Recording goes ahead with the main mic.
            If additionalMicCaptures.Count = 0 Then
                If logCb IsNot Nothing Then
                    logCb.Invoke("Multi-mic: nessun microfono aggiuntivo disponibile")
                End If
            End If

        Catch ex As Exception
            ' Clean up on major error
            If logCb IsNot Nothing Then
                logCb.Invoke($"Errore setup multi-mic: {ex.Message}")
            End If
            ' A failure outside the per-mic handling drops every extra mic, and recording
            ' continues with the main mic only.
            CleanupAdditionalMicrophones()
        End Try
    End Sub

    ''' <summary>
    ''' Handler per dati in arrivo dai microfoni aggiuntivi
    ''' </summary>
    Private Sub AdditionalMic_DataAvailable(sender As Object, e As WaveInEventArgs, micIndex As Integer)
        ' Runs on the thread of the capture that raised it. Errors are logged and the buffer is
        ' dropped, so one bad buffer does not stop the capture.
        Try
            ' Validate micIndex is within bounds
            If micIndex < 0 OrElse micIndex >= additionalMicWriters.Count Then
                Return
            End If

            If micIndex >= additionalMicConfigs.Count Then
                Return
            End If

            Dim currentWriter = additionalMicWriters(micIndex)
            Dim currentConfig = additionalMicConfigs(micIndex)

            ' Additional defensive checks
            If currentWriter Is Nothing OrElse currentConfig Is Nothing Then
                Return
            End If

            ' Don't write during pause (streaming approach) or while auto-start waits
            If _isPaused OrElse isWaitingForTrigger Then
                Return
            End If

            ' If additional mic is muted, write silence
            Dim linearGain As Single = currentConfig.GetLinearGain()
            ' ApplyGainToBuffer takes additionalMicScratch(micIndex) ByRef. When it grows the
            ' array, VB copies the new array back into the list element after the call.
            Dim processedBuffer = ApplyGainToBuffer(e.Buffer, e.BytesRecorded, DirectCast(sender, WasapiCapture).WaveFormat, linearGain, additionalMicScratch(micIndex))

            ' Gain runs before the mute. At unity gain processedBuffer is e.Buffer, so the clear
            ' below zeroes the capture buffer in place.
            If currentConfig.IsMuted Then
                ' Write silence instead of audio
                Array.Clear(processedBuffer, 0, e.BytesRecorded)
            End If

            ' Nothing is written while paused, so pauses are cut out of the file instead of stored
            ' as silence. The file ends up shorter than wall-clock time.
            currentWriter.Write(processedBuffer, 0, e.BytesRecorded)

        Catch ex As Exception
            ' Log error for debugging
            onLog?.Invoke($"Errore elaborazione mic aggiuntivo {micIndex + 2}: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Cleanup delle risorse dei microfoni aggiuntivi
    ''' </summary>
    Private Sub CleanupAdditionalMicrophones()
        ' Stop e dispose degli additional captures
        For Each capture In additionalMicCaptures
            Try
                If capture IsNot Nothing Then
                    capture.StopRecording()
                    capture.Dispose()
                End If
            Catch
                ' Ignora errori di cleanup
            End Try
        Next
        additionalMicCaptures.Clear()

        ' Dispose degli additional writers
        For Each writer In additionalMicWriters
            Try
                If writer IsNot Nothing Then
                    SafeDisposeWriter(writer)
                End If
            Catch
                ' Ignora errori di cleanup
            End Try
        Next
        additionalMicWriters.Clear()

        ' Clear configs and scratch buffers
        additionalMicConfigs.Clear()
        additionalMicScratch.Clear()
        ' Note: additionalTempMicPaths will be deleted in the export methods
    End Sub

    ' ====== Handlers dati in arrivo ======
    Private Sub Mic_DataAvailable(sender As Object, e As WaveInEventArgs)
        ' 1) Auto-rec/VOX: aggiorna detector e pre-roll buffer
        If triggerDetector IsNot Nothing AndAlso e.BytesRecorded > 0 Then
            Try
                ' Estrai float samples da buffer per detector
                Dim sampleCount = e.BytesRecorded \ 4
                Dim floatSamples(sampleCount - 1) As Single
                Buffer.BlockCopy(e.Buffer, 0, floatSamples, 0, e.BytesRecorded)

                ' Processa detector
                Dim channels = If(micCapture IsNot Nothing, micCapture.WaveFormat.Channels, 2)
                triggerDetector.ProcessBuffer(floatSamples, sampleCount, channels)

                ' Alimenta il preroll buffer solo in attesa o in pausa automatica
                If preRollBuffer IsNot Nothing Then
                    ' The pre-roll holds the mic as the file gets it: at the rec gain, and silence
                    ' while muted, computed only when it is fed. The detector above has already read
                    ' the plain input.
                    If isWaitingForTrigger OrElse _isPaused Then
                        Buffer.BlockCopy(ApplyGainToBuffer(e.Buffer, e.BytesRecorded, micCapture.WaveFormat, recMicGain, micScratch), 0, floatSamples, 0, e.BytesRecorded)
                        If micMuted Then Array.Clear(floatSamples, 0, sampleCount)
                    End If
                    ' The pre-roll is fed only while waiting or auto-paused. During active
                    ' recording nothing is buffered, so a flush holds only the audio just before
                    ' the trigger.
                    If isWaitingForTrigger Then
                        ' Modalità waiting: riempi buffer prima del trigger
                        preRollBuffer.Write(floatSamples, 0, sampleCount)
                    ElseIf isAutoPaused AndAlso _isPaused Then
                        ' Modalità auto-pause: alimenta buffer durante pausa automatica
                        ' così il resume non perde i primi suoni
                        preRollBuffer.Write(floatSamples, 0, sampleCount)
                    End If
                End If
            Catch ex As Exception
                Logger.Error($"Errore auto-rec processing: {ex.Message}", "AutoRec")
            End Try
        End If

        ' Calcola picco per UI
        Dim pk As Single? = ComputePeakDb(e.Buffer, e.BytesRecorded, micCapture.WaveFormat)

        ' Se mutato, azzera il buffer (non va in registrazione, non sporca la preview MIC)
        If micMuted Then
            ' The capture buffer is zeroed in place, so the preview feed below also gets silence.
            ' -90 is the same floor that ComputePeakDb uses.
            Array.Clear(e.Buffer, 0, e.BytesRecorded)
            pk = -90.0F
        End If

        ' Gestisci eventi di sistema (clip/silenzio)
        TrackEvents(True, pk)

        ' Meter per UI
        onLevels?.Invoke(pk, Nothing)

        ' Alimenta la preview MIC solo se non c'è una cattura di preview dedicata
        If previewActive AndAlso previewMicCap Is Nothing AndAlso previewMicBuf IsNot Nothing Then
            ' Feeds the preview only when no separate preview capture exists, so the mic is not
            ' heard twice.
            previewMicBuf.AddSamples(e.Buffer, 0, e.BytesRecorded)
        End If

        ' 2) Registrazione su file: SCRIVI SOLO se non sei in "in pausa"
        If _isPaused = False AndAlso Not isWaitingForTrigger Then
            ' Writing needs both no pause and no waiting. micWriter can still be Nothing in
            ' waiting mode or while a segment export has closed it.
            Dim processedBuffer = ApplyGainToBuffer(e.Buffer, e.BytesRecorded, micCapture.WaveFormat, recMicGain, micScratch)
            If micWriter IsNot Nothing Then micWriter.Write(processedBuffer, 0, e.BytesRecorded)
        End If
    End Sub

    ''' <summary>
    ''' Only the mic drives the detector. The loopback feeds meters, events and its own file.
    ''' </summary>
    Private Sub Loop_DataAvailable(sender As Object, e As WaveInEventArgs)
        ' Calcola picco per UI
        Dim pk As Single? = ComputePeakDb(e.Buffer, e.BytesRecorded, loopCapture.WaveFormat)

        ' Se mutato, azzera il buffer (non va in registrazione, non sporca la preview LOOP)
        If loopMuted Then
            Array.Clear(e.Buffer, 0, e.BytesRecorded)
            pk = -90.0F
        End If

        ' Gestisci eventi di sistema
        TrackEvents(False, pk)

        ' Meter per UI
        onLevels?.Invoke(Nothing, pk)

        ' Registra loop (salta se in waiting mode per auto-rec)
        If _isPaused = False AndAlso Not isWaitingForTrigger Then
            Dim processedBuffer = ApplyGainToBuffer(e.Buffer, e.BytesRecorded, loopCapture.WaveFormat, recLoopGain, loopScratch)
            If loopWriter IsNot Nothing Then loopWriter.Write(processedBuffer, 0, e.BytesRecorded)
        End If
    End Sub

    ' ====== Auto-rec/silence auto-stop handlers ======
    ''' <summary>
    ''' Writes silence as long as the mic pre-roll just flushed (bytes in the mic format) into the
    ''' loop and extra mic files, so every track stays in step with the mic.
    ''' </summary>
    Private Sub PadTracksForPreRoll(bytes As Integer)
        For Each w In additionalMicWriters.Concat({loopWriter}).Where(Function(x) x IsNot Nothing)
            Dim n = CInt(CLng(bytes) * w.WaveFormat.AverageBytesPerSecond \ micWriter.WaveFormat.AverageBytesPerSecond)
            n -= n Mod w.WaveFormat.BlockAlign
            w.Write(New Byte(n - 1) {}, 0, n)
        Next
    End Sub

    Private Sub OnAutoRecTriggerActivated()
        ' Two paths. In waiting mode it opens the writers, flushes the pre-roll and starts
        ' writing. While auto-paused it flushes the pre-roll and resumes. In any other state it
        ' only sets the flag and resets the timer.
        Try
            Logger.Info("Auto-rec: TRIGGER ATTIVATO", "AutoRec")
            autoRecTriggerActivated = True

            ' Reset inattività quando trigger attiva (solo per AutoStart)
            If autoRecConfig IsNot Nothing AndAlso autoRecConfig.CurrentMode = AutoRecordingConfiguration.Mode.AutoStart Then
                ' Only AutoStart restarts the inactivity count on activity. AutoPause restarts it
                ' when a pause begins.
                ResetInactivityTimer()
            End If

            ' Distingui tra waiting mode (Auto-Start) e streaming continuo (Auto-Pause)
            If isWaitingForTrigger Then
                ' Modalità Auto-Start waiting
                ' In waiting mode, i WaveFileWriter non ci sono ancora.
                ' Creali ORA e poi svuota il preroll buffer scrivendo tutti i sample.

                ' Crea WaveFileWriter per mic se non esiste
                If micWriter Is Nothing AndAlso micCapture IsNot Nothing Then
                    ' The writer has to exist before the pre-roll flush, so the pre-roll lands at
                    ' the very start of the new file.
                    micWriter = New WaveFileWriter(tempMicPath, micCapture.WaveFormat)
                    Logger.Info("Auto-rec: WaveFileWriter mic creato dopo trigger", "AutoRec")
                End If

                ' Crea WaveFileWriter per loop se non esiste
                If loopWriter Is Nothing AndAlso loopCapture IsNot Nothing Then
                    loopWriter = New WaveFileWriter(tempLoopPath, loopCapture.WaveFormat)
                    Logger.Info("Auto-rec: WaveFileWriter loop creato dopo trigger", "AutoRec")
                End If

                ' Svuota il preroll buffer: flush e scrivi al mic writer
                If preRollBuffer IsNot Nothing AndAlso micWriter IsNot Nothing Then
                    Try
                        Dim prerollSamples = preRollBuffer.Flush()
                        If prerollSamples IsNot Nothing AndAlso prerollSamples.Length > 0 Then
                            ' Converti float samples a bytes e scrivi al mic writer
                            Dim prerollBytes = New Byte(prerollSamples.Length * 4 - 1) {}
                            Buffer.BlockCopy(prerollSamples, 0, prerollBytes, 0, prerollBytes.Length)
                            micWriter.Write(prerollBytes, 0, prerollBytes.Length)
                            PadTracksForPreRoll(prerollBytes.Length)
                            Logger.Info($"Auto-rec: Pre-roll flushed ({prerollSamples.Length} samples)", "AutoRec")
                        End If
                        ' The buffer is cleared after the flush so an old segment's audio is never
                        ' written twice.
                        preRollBuffer.Clear()
                    Catch ex As Exception
                        Logger.Error($"Errore flush pre-roll: {ex.Message}", "AutoRec")
                    End Try
                End If

                ' This flag is cleared only after the writers exist and the pre-roll is written.
                ' The write step in Mic_DataAvailable checks it, so live audio is appended after
                ' the pre-roll.
                isWaitingForTrigger = False
                onLog?.Invoke("Auto-recording: segnale rilevato, registrazione avviata")
                If autoRecConfig IsNot Nothing AndAlso autoRecConfig.EnableAnnouncements Then
                    onSpeak?.Invoke(Localization.T("Say_AutoStart"))
                End If
            ElseIf isAutoPaused AndAlso _isPaused Then
                ' Modalità Auto-Pause: resume se in pausa automatica
                Logger.Info("Auto-rec: Attivazione AUTO-RESUME", "AutoRec")

                ' Svuota il preroll buffer al writer e poi resume
                If preRollBuffer IsNot Nothing AndAlso micWriter IsNot Nothing Then
                    Try
                        Dim prerollSamples = preRollBuffer.Flush()
                        If prerollSamples IsNot Nothing AndAlso prerollSamples.Length > 0 Then
                            ' Converti float samples a bytes e scrivi al mic writer
                            Dim prerollBytes = New Byte(prerollSamples.Length * 4 - 1) {}
                            Buffer.BlockCopy(prerollSamples, 0, prerollBytes, 0, prerollBytes.Length)
                            micWriter.Write(prerollBytes, 0, prerollBytes.Length)
                            PadTracksForPreRoll(prerollBytes.Length)
                            ' The duration assumes the pre-roll's fixed 48 kHz stereo layout. For
                            ' example, 96000 samples gives 1.000 s.
                            Dim prerollDurationSec = prerollSamples.Length / 48000.0 / 2  ' 48kHz stereo
                            Logger.Info($"Auto-rec: Pre-roll flushed al resume ({prerollSamples.Length} samples, {prerollDurationSec:F3}s)", "AutoRec")
                        End If
                        preRollBuffer.Clear()
                    Catch ex As Exception
                        Logger.Error($"Errore flush pre-roll al resume: {ex.Message}", "AutoRec")
                    End Try
                End If

                ' Pause flags are cleared only after the flush, so pre-roll and live audio reach
                ' the writer in order.
                _isPaused = False
                isAutoPaused = False
                autoPauseTriggeredByDetector = False
                onLog?.Invoke("Auto-recording: registrazione ripresa automaticamente")
                If autoRecConfig IsNot Nothing AndAlso autoRecConfig.EnableAnnouncements Then
                    onSpeak?.Invoke(Localization.T("Say_AutoResume"))
                End If
            End If
        Catch ex As Exception
            Logger.Error($"Errore OnAutoRecTriggerActivated: {ex.Message}", "AutoRec")
        End Try
    End Sub

    ''' <summary>
    ''' In AutoStart, each release exports the finished segment and returns to waiting. In AutoPause
    ''' it only pauses.
    ''' </summary>
    Private Sub OnAutoRecTriggerReleased()
        Try
            Logger.Info("Auto-rec: TRIGGER RILASCIATO", "AutoRec")

            If autoRecConfig Is Nothing Then Return

            ' Auto-Start: dopo ogni segmento, torna in waiting
            If autoRecConfig.CurrentMode = AutoRecordingConfiguration.Mode.AutoStart Then
                ' stopping blocks a second segment export while one is running. A release during
                ' an export is ignored.
                If IsRecording AndAlso Not isWaitingForTrigger AndAlso Not stopping Then
                    Logger.Info("Auto-rec: Avvio esportazione segmento", "AutoRec")

                    If autoRecConfig.EnableAnnouncements Then
                        onSpeak?.Invoke(Localization.T("Say_AutoExportSegment"))
                    End If

                    ' Lancia esportazione in background
                    stopping = True

                    ' Cattura i parametri necessari prima di avviare il thread
                    Dim capturedTempDir = tempDir
                    ' Copies are taken because the export thread later replaces tempMicPath and
                    ' tempLoopPath with the next segment's files.
                    Dim capturedTempMicPath = tempMicPath
                    Dim capturedTempLoopPath = tempLoopPath
                    Dim capturedAdditionalTempMicPaths = New List(Of String)(additionalTempMicPaths) ' Copia per evitare race conditions
                    Dim capturedOutputFormat = outputFormat
                    Dim capturedBitrate = bitrate
                    Dim capturedSaveMode = recSaveMode
                    Dim capturedOutputFolder = outputFolder

                    ' Segment cycle: stop captures, close writers, export, delete the temp files,
                    ' open new files, return to waiting, restart the same capture objects.
                    ' Captures stay allocated throughout, so IsRecording stays true.
                    Dim exportThread As New System.Threading.Thread(
                        Sub()
                            Try
                                ' Stop captures e cleanup come in StopRecording normale MA SENZA detector deinit
                                Try
                                    ' Each stop is wrapped separately so one failing device does
                                    ' not keep the others running.
                                    micCapture?.StopRecording()
                                Catch
                                End Try
                                Try
                                    loopCapture?.StopRecording()
                                Catch
                                End Try
                                ' Stop anche dei microfoni aggiuntivi
                                For Each addMicCapture In additionalMicCaptures
                                    Try
                                        addMicCapture?.StopRecording()
                                    Catch
                                    End Try
                                Next

                                ' Aspetta qualche ms per assicurare flush
                                System.Threading.Thread.Sleep(300)

                                ' Chiudi writer
                                SafeDisposeWriter(micWriter)
                                micWriter = Nothing
                                SafeDisposeWriter(loopWriter)
                                loopWriter = Nothing

                                ' Chiudi writers dei microfoni aggiuntivi
                                For Each addMicWriter In additionalMicWriters
                                    SafeDisposeWriter(addMicWriter)
                                Next
                                ' Only the writers are dropped here. additionalMicCaptures is
                                ' kept, and new writers are added below in the same index order.
                                additionalMicWriters.Clear()

                                System.Threading.Thread.Sleep(200)

                                ' Esporta il segmento
                                onLog?.Invoke("Auto-rec: Esportazione segmento in corso...")
                                Dim outFiles As List(Of String)
                                If capturedSaveMode = SaveMode.Separate Then
                                    ' This must run before additionalTempMicPaths is cleared
                                    ' below. Both export methods read the field, not the captured
                                    ' copy, to find the extra mic files.
                                    outFiles = ExportSeparateFromDisk(capturedTempMicPath, capturedTempLoopPath, capturedOutputFolder, capturedOutputFormat, capturedBitrate, onLog, Nothing)
                                Else
                                    outFiles = ExportMergedFromDisk(capturedTempMicPath, capturedTempLoopPath, capturedOutputFolder, capturedOutputFormat, capturedBitrate, onLog, Nothing)
                                End If
                                onLog?.Invoke($"Auto-rec: Segmento esportato ({outFiles.Count} file)")
                                Logger.Info($"Segmento esportato: {String.Join(", ", outFiles)}", "AutoRec")

                                ' Cleanup file temporanei
                                SafeDeleteNoRetry(capturedTempMicPath)
                                SafeDeleteNoRetry(capturedTempLoopPath)
                                For Each tmpPath In capturedAdditionalTempMicPaths
                                    SafeDeleteNoRetry(tmpPath)
                                Next

                                ' Crea nuovi file temporanei per prossima registrazione
                                ' Timestamp con millisecondi per unicità garantita (rimuoviamo : che è invalido per i filename)
                                Dim uniqueTsMs = DateTime.Now.ToString("yyyyMMdd_HHmmss_fff")
                                ' A millisecond timestamp keeps each segment's files distinct
                                ' inside the reused temp directory. StopRecording later exports
                                ' from these new fields.
                                tempMicPath = Path.Combine(capturedTempDir, $"mic_{uniqueTsMs}.wav")
                                tempLoopPath = Path.Combine(capturedTempDir, $"loop_{uniqueTsMs}.wav")

                                ' Ricrea i writer per la prossima registrazione
                                If micCapture IsNot Nothing AndAlso micCapture.WaveFormat IsNot Nothing Then
                                    micWriter = New WaveFileWriter(tempMicPath, micCapture.WaveFormat)
                                End If
                                If loopCapture IsNot Nothing AndAlso loopCapture.WaveFormat IsNot Nothing Then
                                    loopWriter = New WaveFileWriter(tempLoopPath, loopCapture.WaveFormat)
                                End If

                                ' Crea i writer per i microfoni aggiuntivi
                                additionalTempMicPaths.Clear()
                                Dim micCounter As Integer = 2
                                For i = 0 To additionalMicCaptures.Count - 1
                                    If additionalMicCaptures(i) IsNot Nothing Then
                                        Dim addMicPath = Path.Combine(capturedTempDir, $"mic{micCounter}_{uniqueTsMs}.wav")
                                        Dim addMicWriter = New WaveFileWriter(addMicPath, additionalMicCaptures(i).WaveFormat)
                                        additionalMicWriters.Add(addMicWriter)
                                        additionalTempMicPaths.Add(addMicPath)
                                        micCounter += 1
                                    End If
                                Next

                                ' Torna a waiting mode (resetta detector e flag)
                                isWaitingForTrigger = True
                                autoRecTriggerActivated = False

                                ' Svuota il preroll buffer così non contiene il trigger rantio
                                ' (altrimenti al prossimo request il buffer include il pre-roll col vecchio segmento)
                                If preRollBuffer IsNot Nothing Then
                                    preRollBuffer.Clear()
                                End If

                                ' Riattiva microfoni: all'inizio erano attivati in StartRecording
                                ' ma li abbiamo stoppati durante export. Riavviali e il detector
                                ' senterà il trigger e farà il flush del pre-roll buffer
                                If micCapture IsNot Nothing Then
                                    ' The same capture objects restart with their handlers still
                                    ' attached. No new AddHandler is needed.
                                    micCapture.StartRecording()
                                End If
                                If loopCapture IsNot Nothing Then
                                    loopCapture.StartRecording()
                                End If
                                ' Riavvia anche i microfoni aggiuntivi
                                For Each addMicCapture In additionalMicCaptures
                                    If addMicCapture IsNot Nothing Then
                                        addMicCapture.StartRecording()
                                    End If
                                Next

                                ' Reset timer inattività e detector per prossimo segmento
                                ResetInactivityTimer()

                                ' Resetta il detector per il prossimo segmento
                                If triggerDetector IsNot Nothing Then
                                    Try
                                        triggerDetector.Reset()
                                        Logger.Info("Detector resettato per prossimo segmento", "AutoRec")
                                    Catch ex As Exception
                                        Logger.Error($"Errore reset detector: {ex.Message}", "AutoRec")
                                    End Try
                                End If

                                onLog?.Invoke("Auto-rec: Pronto per prossimo segmento (waiting mode)")
                                Logger.Info("Sistema pronto per prossimo segmento", "AutoRec")

                                If autoRecConfig IsNot Nothing AndAlso autoRecConfig.EnableAnnouncements Then
                                    onSpeak?.Invoke(Localization.T("Say_AutoReadyNextSegment"))
                                End If
                                ' stopping is cleared once the next segment is ready, so the next
                                ' trigger release can start another segment export and a stop
                                ' that waited for this one finds the restarted captures.
                                stopping = False
                            Catch ex As Exception
                                Logger.Error($"Errore esportazione segmento: {ex.Message}", "AutoRec")
                                onLog?.Invoke($"ERRORE esportazione segmento: {ex.Message}")
                                ' On failure only stopping is reset. Captures, writers and flags
                                ' stay as the failed step left them.
                                stopping = False
                            End Try
                        End Sub
                    ) With {.IsBackground = True}
                    exportThread.Start()
                End If
            ElseIf autoRecConfig.CurrentMode = AutoRecordingConfiguration.Mode.AutoPause Then
                ' Auto-Pause: entra in pausa se in registrazione
                If IsRecording AndAlso Not _isPaused AndAlso Not isWaitingForTrigger Then
                    Logger.Info("Auto-rec: Attivazione AUTO-PAUSE", "AutoRec")
                    ' Only file writing stops. Captures keep running, so the meters, detector and
                    ' pre-roll keep getting audio for the auto-resume.
                    _isPaused = True
                    isAutoPaused = True
                    ' isAutoPaused marks a pause made by the detector. Auto-resume needs it, so a
                    ' pause from the user is never lifted by the detector.
                    autoPauseTriggeredByDetector = True

                    ' Reset inattività quando entra in auto-pause
                    ResetInactivityTimer()

                    onLog?.Invoke("Auto-recording: pausa automatica attivata")
                    If autoRecConfig.EnableAnnouncements Then
                        onSpeak?.Invoke(Localization.T("Say_AutoPause"))
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.Error($"Errore OnAutoRecTriggerReleased: {ex.Message}", "AutoRec")
        End Try
    End Sub

    ' ====== Metodi timer inattività ======
    Private Sub StartInactivityTimer()
        ' The check runs every 30 s, so the stop comes up to 30 s after the limit. For example, a
        ' 10 minute limit stops between 10:00 and 10:30.
        Try
            StopInactivityTimer()
            inactivityStartTime = DateTime.Now
            inactivityTimer = New Threading.Timer(AddressOf CheckInactivityTimeout, Nothing,
                                                  TimeSpan.FromSeconds(30), TimeSpan.FromSeconds(30))
            Logger.Info("Timer inattività avviato", "AutoRec")
        Catch ex As Exception
            Logger.Error($"Errore avvio timer inattività: {ex.Message}", "AutoRec")
        End Try
    End Sub

    Private Sub StopInactivityTimer()
        Try
            If inactivityTimer IsNot Nothing Then
                inactivityTimer.Dispose()
                inactivityTimer = Nothing
                Logger.Info("Timer inattività fermato", "AutoRec")
            End If
            inactivityStartTime = DateTime.MinValue
        Catch ex As Exception
            Logger.Error($"Errore stop timer inattività: {ex.Message}", "AutoRec")
        End Try
    End Sub

    Private Sub ResetInactivityTimer()
        ' Reset il timer di inattività al momento corrente
        inactivityStartTime = DateTime.Now
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool timer thread, apart from the capture threads.
    ''' </summary>
    Private Sub CheckInactivityTimeout(state As Object)
        Try
            ' MinValue means the timer was stopped. A tick already queued then does nothing.
            If inactivityStartTime = DateTime.MinValue Then Return
            If inactivityTimeoutMinutes <= 0 Then Return

            ' Verifica che sia in registrazione valida per Auto-Start
            If Not IsRecording Then Return
            ' Only idle time counts: waiting in AutoStart, paused in AutoPause. Any other state
            ' skips this tick.
            If autoRecConfig IsNot Nothing AndAlso autoRecConfig.CurrentMode = AutoRecordingConfiguration.Mode.AutoStart Then
                If Not isWaitingForTrigger Then Return
            End If
            If autoRecConfig IsNot Nothing AndAlso autoRecConfig.CurrentMode = AutoRecordingConfiguration.Mode.AutoPause Then
                If Not _isPaused Then Return
            End If

            ' Verifica il timeout raggiunto
            Dim inactivityDuration = DateTime.Now - inactivityStartTime
            Dim currentTimeoutMinutes = inactivityTimeoutMinutes

            ' For example, started 10.2 minutes ago with a 10 minute limit, this passes and the
            ' stop begins.
            If inactivityDuration.TotalMinutes >= currentTimeoutMinutes Then
                Logger.Info($"Timeout inattività raggiunto: {inactivityDuration.TotalMinutes:F1} minuti", "AutoRec")

                ' Stays empty when there is no config. The log and speak calls then get an empty
                ' string.
                Dim autoStopMessage = ""
                If autoRecConfig IsNot Nothing Then
                    Select Case autoRecConfig.CurrentMode
                        Case AutoRecordingConfiguration.Mode.AutoStart
                            autoStopMessage = $"Nessun audio rilevato per {currentTimeoutMinutes} minuti, fermo la registrazione"
                        Case AutoRecordingConfiguration.Mode.AutoPause
                            autoStopMessage = $"Pausa prolungata per {currentTimeoutMinutes} minuti, fermo ed esporto la registrazione"
                    End Select
                End If

                onLog?.Invoke(autoStopMessage)
                If autoRecConfig IsNot Nothing AndAlso autoRecConfig.EnableAnnouncements Then
                    onSpeak?.Invoke(autoStopMessage)
                End If

                ' Ferma il timer e lancia lo stop
                StopInactivityTimer()

                ' Lancia lo stop in background thread
                System.Threading.ThreadPool.QueueUserWorkItem(Sub(a)
                                                                  Try
                                                                      Thread.Sleep(1000)
                                                                      If autoRecConfig IsNot Nothing Then
                                                                          Select Case autoRecConfig.CurrentMode
                                                                              Case AutoRecordingConfiguration.Mode.AutoStart
                                                                                  ' Auto-Start: ForceStop senza export
                                                                                  Logger.Info("Timeout Auto-Start: ForceStop senza export", "AutoRec")
                                                                                  ' In AutoStart the timeout happens while waiting.
                                                                                  ' All finished segments are already exported, so the
                                                                                  ' open files are discarded without export.
                                                                                  ForceStopAutoRec()
                                                                              Case AutoRecordingConfiguration.Mode.AutoPause
                                                                                  ' Auto-Pause: StopRecording con export
                                                                                  Logger.Info("Timeout Auto-Pause: StopRecording con export", "AutoRec")
                                                                                  ' The stored UI callbacks are passed on, so a
                                                                                  ' timed-out AutoPause session ends like a manual
                                                                                  ' stop.
                                                                                  StopRecording(onLog, onRecordingReady, onRecordingDone, Nothing)
                                                                          End Select
                                                                      Else
                                                                          ForceStopAutoRec()
                                                                      End If
                                                                  Catch ex As Exception
                                                                      Logger.Error($"Errore timeout stop: {ex.Message}", "AutoRec")
                                                                  End Try
                                                              End Sub)
            End If
        Catch ex As Exception
            Logger.Error($"Errore check timeout: {ex.Message}", "AutoRec")
        End Try
    End Sub
    Private Sub HandleEngineLog(msg As String)

        Logger.Info(msg, "AudioEngine")
    End Sub

    ''' <summary>
    ''' Unlike NormalizeVolumePercent, this caps at 1.0, so 150% gives 1.0 here. It always uses the
    ''' rec gains and ignores the mute flags.
    ''' </summary>
    Public Sub Preview_RefreshGains(Optional logCb As Action(Of String) = Nothing)
        ' Se la preview non è attiva non abbiamo nulla a cui aggiornare i volumi.
        If Not previewActive Then
            If logCb IsNot Nothing Then logCb.Invoke("Preview_RefreshGains: preview non attivo, nessun aggiornamento applicato.")
            Return
        End If

        ' Proviamo a leggere i valori dalle Settings (defensivo: se manca, valore predefinito 100%).
        Try
            Dim recMic As Integer = If(My.Settings IsNot Nothing, My.Settings.RecMicGainPercent, 100)
            Dim recLoop As Integer = If(My.Settings IsNot Nothing, My.Settings.RecLoopGainPercent, 100)
            Dim bgPreview As Integer = If(My.Settings IsNot Nothing, My.Settings.PreviewBgGainPercent, 100)

            ' Impostare i volumi del preview usando gli stessi canali dello stream corrente.
            Dim newMicVol As Single = CSng(Math.Max(0.0, Math.Min(1.0, recMic / 100.0)))
            Dim newLoopVol As Single = CSng(Math.Max(0.0, Math.Min(1.0, recLoop / 100.0)))
            Dim newBgVol As Single = CSng(Math.Max(0.0, Math.Min(1.0, bgPreview / 100.0)))

            If previewMicVol IsNot Nothing Then previewMicVol.Volume = newMicVol
            If previewLoopVol IsNot Nothing Then previewLoopVol.Volume = newLoopVol
            If previewBgVol IsNot Nothing Then previewBgVol.Volume = newBgVol ' LOOP in preview

            If logCb IsNot Nothing Then logCb.Invoke($"Preview_RefreshGains: Mic={recMic}% Loop={recLoop}% BG={bgPreview}%")

        Catch ex As Exception
            If logCb IsNot Nothing Then logCb.Invoke("Preview_RefreshGains: errore: " & ex.Message)
        End Try
    End Sub


    ' ====== TEST CAPTURE (scrive MIC e LOOP in file separati) ======
    Public Sub StartTestCapture(micDevice As MMDevice,
                            renderDevice As MMDevice,
                            Optional durationSec As Integer = 10,
                            Optional logCb As Action(Of String) = Nothing,
                            Optional doneCb As Action(Of String) = Nothing)

        ' A test and a recording exclude each other, and only one test runs at a time.
        If testActive Then Throw New InvalidOperationException("Test già in corso.")
        If IsRecording Then Throw New InvalidOperationException("Registrazione in corso.")

        If micDevice Is Nothing Then Throw New ArgumentNullException(NameOf(micDevice))
        If renderDevice Is Nothing Then Throw New ArgumentNullException(NameOf(renderDevice))

        onTestLog = logCb
        onTestDone = doneCb
        testActive = True
        ' BuildBaseName reads this field.
        recordingStartTime = DateTime.Now  ' usato per BuildBaseName()
        testFinalPath = Nothing

        Try : MediaFoundationApi.Startup() : Catch : End Try

        ' Temp dir unico
        Dim ts = DateTime.Now.ToString("yyyyMMdd_HHmmss")
        ' A separate folder from recording sessions, named by the time to the second and the
        ' process id.
        testTempDir = Path.Combine(Path.GetTempPath(), $"MiriLor_Test_{ts}_{Process.GetCurrentProcess().Id}")
        Directory.CreateDirectory(testTempDir)
        testTempMicPath = Path.Combine(testTempDir, "test_mic.wav")
        testTempLoopPath = Path.Combine(testTempDir, "test_loop.wav")
        ' The final file stays in the test folder. StopTestCapture deletes only the two source
        ' files, so LastTestFilePath stays playable.
        testFinalPath = Path.Combine(testTempDir, "test_final.wav")

        ' Crea recovery manifest per test recovery
        Try
            ' Test sessions also get a manifest. Failure is ignored and the test runs without
            ' recovery data.
            currentManifest = RecoveryManager.CreateManifest(
                testTempDir, testTempMicPath, testTempLoopPath, testTempDir, "WAV", 0, SaveMode.Merged, True)
        Catch
            currentManifest = Nothing
        End Try

        ' --- IMPORTANTISSIMO: prendi la modalità input PRIMA di usarla nei writer ---
        Try
            ' The export at the end of the test reads micInputMode, so it is loaded here before
            ' any capture starts.
            micInputMode = My.Settings.MicInputMode
            If String.IsNullOrWhiteSpace(micInputMode) Then micInputMode = "Stereo"
        Catch
            micInputMode = "Stereo"
        End Try

        ' --- Applica i mute da Settings prima di iniziare il test ---
        Try
            ' Mutes and gains from Settings apply to the test just as they would to a recording.
            micMuted = My.Settings.MuteMicDefault
            loopMuted = My.Settings.MuteLoopDefault
        Catch
            micMuted = False
            loopMuted = False
        End Try

        ' --- (non tecnicamente necessario qui, ma coerente) Applica i gain di default da Settings ---
        Try
            SetRecordingGains(My.Settings.RecMicGainPercent, My.Settings.RecLoopGainPercent)
        Catch
            ' ignora, lasciamo i default del motore
        End Try

        Try
            ' --- Capture MIC ---
            testMicCap = New WasapiCapture(micDevice, False, micBufferMs)
            ' The writer uses the device's native format, so the test files need the same
            ' conversion as recordings.
            testMicWriter = New WaveFileWriter(testTempMicPath, testMicCap.WaveFormat)
            AddHandler testMicCap.DataAvailable, AddressOf TestMic_DataAvailable

            ' --- Capture LOOP (loopback) ---
            Try
                testLoopCap = New WasapiLoopbackCapture(renderDevice)
            Catch ex As MissingMethodException
                If onTestLog IsNot Nothing Then onTestLog.Invoke("Nota: uso il loopback del dispositivo di uscita predefinito.")
                testLoopCap = New WasapiLoopbackCapture()
            Catch ex As NotSupportedException
                If onTestLog IsNot Nothing Then onTestLog.Invoke("Nota: il dispositivo selezionato non espone loopback; uso il predefinito.")
                testLoopCap = New WasapiLoopbackCapture()
            Catch ex As Exception
                Throw New AudioDeviceException($"Impossibile inizializzare la cattura loopback per il test: {ex.Message}", "Loopback", renderDevice.ID, ex)
            End Try

            testLoopWriter = New WaveFileWriter(testTempLoopPath, testLoopCap.WaveFormat)
            AddHandler testLoopCap.DataAvailable, AddressOf TestLoop_DataAvailable

            ' Avvio
            testMicCap.StartRecording()
            testLoopCap.StartRecording()
        Catch
            ' A capture that cannot be opened or started releases what the test holds, so a later
            ' test can start.
            Try : testMicCap?.Dispose() : Catch : End Try
            testMicCap = Nothing
            Try : testLoopCap?.Dispose() : Catch : End Try
            testLoopCap = Nothing
            Try : testMicWriter?.Dispose() : Catch : End Try
            testMicWriter = Nothing
            Try : testLoopWriter?.Dispose() : Catch : End Try
            testLoopWriter = Nothing
            SafeDeleteDirNoRetry(testTempDir)
            testActive = False
            Throw
        End Try
        onTestLog?.Invoke($"Test: cattura avviata ({durationSec}s). Temporanei in: {testTempDir}")

        ' Aggiorna manifest con sample rates
        Try
            If currentManifest IsNot Nothing Then
                currentManifest.MicSampleRate = testMicCap.WaveFormat.SampleRate
                currentManifest.LoopSampleRate = testLoopCap.WaveFormat.SampleRate
                RecoveryManager.SaveManifest(currentManifest)
            End If
        Catch
        End Try

        ' Timer: stop automatico alla scadenza
        testTimer = New System.Timers.Timer(durationSec * 1000)
        ' One-shot. Elapsed fires once on a thread-pool thread after durationSec seconds, for
        ' example 10000 ms for 10 s.
        testTimer.AutoReset = False
        AddHandler testTimer.Elapsed, Sub(s, a)
                                          ' Calls StopTestCapture from the timer thread with the
                                          ' test log callback.
                                          StopTestCapture(onTestLog)
                                      End Sub
        testTimer.Start()
    End Sub

    ''' <summary>
    ''' Can be called by the user or by the timer. The testActive check returns at once if no test
    ''' is running.
    ''' </summary>
    Public Sub StopTestCapture(Optional logCb As Action(Of String) = Nothing)
        If Not testActive Then Return

        ' Ferma timer se ancora attivo
        If testTimer IsNot Nothing Then
            testTimer.Stop()
            testTimer.Dispose()
            testTimer = Nothing
        End If

        ' Ferma catture
        Try : testMicCap?.StopRecording() : Catch : End Try
        ' Writers are disposed only after the captures stop, so every buffer has been written
        ' before the headers are finalized.
        Try : testLoopCap?.StopRecording() : Catch : End Try

        ' Chiudi i writer
        Try : testMicWriter?.Dispose() : Catch : End Try
        testMicWriter = Nothing
        Try : testLoopWriter?.Dispose() : Catch : End Try
        testLoopWriter = Nothing

        ' Dispose capture
        Try : testMicCap?.Dispose() : Catch : End Try
        testMicCap = Nothing
        Try : testLoopCap?.Dispose() : Catch : End Try
        testLoopCap = Nothing

        ' Finalizzazione asincrona: scrivi un unico file con entrambi i canali
        Task.Run(Sub()
                     Try
                         ' Leggi i file WAV registrati in memoria per evitare lock sui file temporanei
                         Dim micBytes = File.ReadAllBytes(testTempMicPath)
                         Dim loopBytes = File.ReadAllBytes(testTempLoopPath)
                         WriteMergedWavFromMemory(micBytes, loopBytes, testFinalPath, logCb)
                         logCb?.Invoke("Test: file pronto: " & testFinalPath)
                         onTestDone?.Invoke(testFinalPath)
                     Catch ex As Exception
                         logCb?.Invoke("Test: errore finalizzazione: " & ex.Message)
                         onTestDone?.Invoke(Nothing)
                     Finally
                         ' Cleared only after finalization, so a new test cannot start while this
                         ' one is still being written.
                         testActive = False
                         ' Elimina il manifest PRIMA dei file temporanei
                         ' per evitare che il recovery li rilevi durante la pulizia
                         Try
                             If currentManifest IsNot Nothing Then
                                 RecoveryManager.DeleteManifest(currentManifest)
                                 currentManifest = Nothing
                             End If
                         Catch : End Try
                         ' Only the two source files are deleted. The folder and test_final.wav
                         ' stay.
                         SafeDeleteNoRetry(testTempMicPath)
                         SafeDeleteNoRetry(testTempLoopPath)
                     End Try
                 End Sub)
    End Sub

    ''' <summary>
    ''' Same order as the extra mics: gain, then mute, then write. A mute at unity gain clears the
    ''' capture buffer itself.
    ''' </summary>
    Private Sub TestMic_DataAvailable(sender As Object, e As WaveInEventArgs)
        Try
            ' The writer is set to Nothing when the test stops. A late buffer is then dropped.
            If testMicWriter Is Nothing Then Exit Sub
            Dim b = ApplyGainToBuffer(e.Buffer, e.BytesRecorded, testMicCap.WaveFormat, recMicGain, micScratch)
            If micMuted Then
                Array.Clear(b, 0, e.BytesRecorded)
            End If
            testMicWriter.Write(b, 0, e.BytesRecorded)
        Catch
            ' ignore in test
        End Try
    End Sub

    Private Sub TestLoop_DataAvailable(sender As Object, e As WaveInEventArgs)
        Try
            If testLoopWriter Is Nothing Then Exit Sub
            Dim b = ApplyGainToBuffer(e.Buffer, e.BytesRecorded, testLoopCap.WaveFormat, recLoopGain, loopScratch)
            If loopMuted Then
                Array.Clear(b, 0, e.BytesRecorded)
            End If
            testLoopWriter.Write(b, 0, e.BytesRecorded)
        Catch
            ' ignore in test
        End Try
    End Sub

    ' ====== Helpers volume/gain ======
    Private Shared Function NormalizeVolumePercent(percent As Integer) As Single
        ' For example, 100 gives 1.0, 250 gives 2.0 and -5 gives 0.
        Dim v As Single = percent / 100.0F
        If v < 0.0F Then v = 0.0F
        If v > 2.0F Then v = 2.0F ' clamp prudenziale (200%)
        Return v
    End Function

    ' -----------------------------
    ' Safe setting accessor (fallback)
    ' -----------------------------
    Private Function SafeGetInt(settingName As String, fallback As Integer) As Integer
        ' The setting is looked up by name. A missing property, a null value or a value that
        ' cannot be converted returns fallback.
        Try
            Dim prop = My.Settings.GetType().GetProperty(settingName)
            If prop Is Nothing Then Return fallback
            Dim val = prop.GetValue(My.Settings, Nothing)
            If val Is Nothing Then Return fallback
            Return CInt(val)
        Catch
            Return fallback
        End Try
    End Function

    ' -----------------------------
    ' Attenuation conversion
    ' -----------------------------
    Private Shared Function AttenuationDbToLin(attDb As Integer) As Single
        ' attDb positivo = attenuazione; es. 6 -> circa 0.5
        Dim db As Single = Math.Max(0, attDb)
        ' 10^(-db/20)
        Return CSng(10 ^ (-db / 20.0))
    End Function

    ' -----------------------------
    ' ApplyPreviewVolumes
    ' -----------------------------
    Private Sub ApplyPreviewVolumes(Optional monOutIdUsed As String = Nothing)
        ' Non agire se preview non attivo
        If Not previewActive Then Exit Sub

        ' Leggi fader globale PreviewUseRecGains e i valori centralizzati
        Dim usedRec As Boolean
        Try
            usedRec = My.Settings.PreviewUseRecGains
        Catch
            usedRec = False
        End Try

        ' Preleva i valori considerando la scelta (ora letti dal pool Rec)
        Dim micPercent As Integer = If(usedRec,
                             SafeGetInt("RecMicGainPercent", SafeGetInt("MonitorMicGainPercent", 100)),
                             SafeGetInt("MonitorMicGainPercent", 100))
        ' With rec gains selected, a missing rec setting falls back to the monitor setting, and
        ' then to 100.
        Dim bgPercent As Integer = If(usedRec,
                             SafeGetInt("RecLoopGainPercent", SafeGetInt("MonitorBgGainPercent", 100)),
                             SafeGetInt("MonitorBgGainPercent", 100))

        ' Normalizza — clamp di sicurezza avviene in NormalizeVolumePercent
        Dim micVol As Single = NormalizeVolumePercent(micPercent)
        Dim bgVol As Single = NormalizeVolumePercent(bgPercent)

        ' --- Hazard Safety (0 dB ↔ attenuazione) ---
        Dim hzEnabled As Boolean = False
        Dim hzAttDb As Integer = 0
        Try
            hzEnabled = My.Settings.MonitorSafetyMode
            hzAttDb = My.Settings.MonitorAutoAttenuationDb
        Catch
            hzEnabled = False : hzAttDb = 0
        End Try

        ' Attenuation applies only when the output recorded in LastOutId matches the selected
        ' monitor output, compared ignoring case.
        If hzEnabled Then
            ' Confronta output ATTUALMENTE usato per la preview (fonte di verità = Settings.LastOutId)
            ' fallback su Settings.MonitorOutputDeviceId solo se mancante (prime inizializzazioni)
            Dim curOutId As String = ""
            Try : curOutId = My.Settings.LastOutId : Catch : curOutId = "" : End Try  ' robust
            ' If() keeps monOutIdUsed unless it is Nothing. An empty string passes through, and
            ' the check below then skips attenuation.
            Dim selOutId As String = If(monOutIdUsed, My.Settings.MonitorOutputDeviceId) ' preferisci quello effettivamente passato

            If Not String.IsNullOrEmpty(curOutId) AndAlso
           Not String.IsNullOrEmpty(selOutId) AndAlso
           String.Equals(curOutId, selOutId, StringComparison.OrdinalIgnoreCase) Then

                ' Attenua SOLO i fader mic/bg passati
                Dim k As Single = AttenuationDbToLin(hzAttDb)
                ' For example, 6 dB gives about 0.501, so 100% mic becomes about 0.50. 12 dB gives
                ' about 0.251.
                micVol *= k
                bgVol *= k

            End If
        End If

        ' Clamp 0..2 di sicurezza
        If previewMicVol IsNot Nothing Then previewMicVol.Volume = Math.Max(0.0F, Math.Min(2.0F, micVol))
        ' The BG and loop preview faders both follow the same bgPercent.
        If previewBgVol IsNot Nothing Then previewBgVol.Volume = Math.Max(0.0F, Math.Min(2.0F, bgVol))
        If previewLoopVol IsNot Nothing Then previewLoopVol.Volume = Math.Max(0.0F, Math.Min(2.0F, bgVol))
    End Sub

    Public Sub RefreshPreviewGains()
        Dim monOutId As String = ""
        Try
            monOutId = My.Settings.MonitorOutputDeviceId
        Catch
            monOutId = ""
        End Try
        ApplyPreviewVolumes(monOutId)
    End Sub

    ''' <summary>
    ''' Reads Settings without a Try, unlike the other preview refresh methods. Does nothing when
    ''' the preview is off.
    ''' </summary>
    Private Sub ApplyPreviewMutes()
        If Not previewActive Then Return

        ' MIC
        If previewMicVol IsNot Nothing Then
            If micMuted Then
                previewMicVol.Volume = 0.0F
            Else
                Dim micPercent As Integer = If(My.Settings.PreviewUseRecGains,
                My.Settings.RecMicGainPercent,
                My.Settings.MonitorMicGainPercent)
                previewMicVol.Volume = NormalizeVolumePercent(micPercent)
            End If
        End If

        ' LOOP (rispetta se vuoi che PreviewUseRecGains guidi anche la loop/BG preview)
        If previewBgVol IsNot Nothing Then
            If loopMuted Then
                previewBgVol.Volume = 0.0F
            Else
                Dim loopPercent As Integer = If(My.Settings.PreviewUseRecGains,
                My.Settings.RecLoopGainPercent,
                My.Settings.MonitorBgGainPercent)
                previewBgVol.Volume = NormalizeVolumePercent(loopPercent)
            End If
        End If
    End Sub

    ' ====== FADE SOLO IN REGISTRAZIONE (MERGED e SEPARATE) ======
    Private Function ApplyFadesIfAny(p As ISampleProvider, totalSamples As Long) As ISampleProvider
        ' Lengths are counted in interleaved samples at the provider's rate. Disabled fades return
        ' the provider untouched.
        Dim fin As Boolean = My.Settings.FadeInEnabled
        Dim fout As Boolean = My.Settings.FadeOutEnabled
        If Not fin AndAlso Not fout Then Return p

        Dim sr As Integer = p.WaveFormat.SampleRate
        Dim ch As Integer = p.WaveFormat.Channels

        Dim fadeInSamples As Long = 0
        Dim fadeOutSamples As Long = 0

        If fin Then
            ' For example, 500 ms at 48000 Hz stereo is 24000 frames times 2, which is 48000
            ' samples.
            fadeInSamples = CLng((Math.Max(0, My.Settings.FadeInMs) / 1000.0) * sr) * ch
        End If
        If fout Then
            fadeOutSamples = CLng((Math.Max(0, My.Settings.FadeOutMs) / 1000.0) * sr) * ch
        End If

        ' totalSamples has to count in the same interleaved units, or the fade-out will start at
        ' the wrong point.
        Return New FixedFadeInOutSampleProvider(p, totalSamples, fadeInSamples, fadeOutSamples)
    End Function

    ' -----------------------------
    ' TrackEvents (log su UI per Clip / Silenzio)
    ' -----------------------------
    Private Sub TrackEvents(isMic As Boolean, peakDb As Single?)
        ' A null peak, from an empty buffer or an unsupported format, skips both clip and silence
        ' tracking.
        If peakDb Is Nothing Then Return
        Dim db = peakDb.Value

        ' The peak is capped at 0 dB. With the default -0.1 dB threshold, any sample of about
        ' 0.9886 or more counts as clipping. Each start and end is logged once.
        If db >= ClipThresholdDb Then
            If isMic AndAlso Not micClipping Then
                micClipping = True
                onLog?.Invoke("Attenzione: CLIP microfono.")
            End If
            If Not isMic AndAlso Not loopClipping Then
                loopClipping = True
                onLog?.Invoke("Attenzione: CLIP loopback.")
            End If
        Else
            If isMic AndAlso micClipping Then
                micClipping = False
                onLog?.Invoke("Clip microfono terminato.")
            End If
            If Not isMic AndAlso loopClipping Then
                loopClipping = False
                onLog?.Invoke("Clip loopback terminato.")
            End If
        End If

        ' Muted input is reported at -90 dB, so a muted channel always counts as silent.
        Dim isSilentNow As Boolean = (db <= SilenceThresholdDb)
        If isMic Then
            ' The counter grows by the nominal buffer length, not the measured length. For
            ' example, 2000 ms needs 40 silent 50 ms buffers.
            micSilenceMs = If(isSilentNow, micSilenceMs + micBufferMs, 0)
            If micSilenceMs >= SilenceDurationMs AndAlso Not micSilent Then
                micSilent = True
                onLog?.Invoke("Silenzio prolungato microfono.")
            End If
            ' The silence state ends only when a non-silent buffer resets the counter to 0.
            If micSilenceMs = 0 AndAlso micSilent Then
                micSilent = False
                onLog?.Invoke("Fine silenzio microfono.")
            End If
        Else
            loopSilenceMs = If(isSilentNow, loopSilenceMs + loopBufferMs, 0)
            If loopSilenceMs >= SilenceDurationMs AndAlso Not loopSilent Then
                loopSilent = True
                onLog?.Invoke("Silenzio prolungato loopback.")
            End If
            If loopSilenceMs = 0 AndAlso loopSilent Then
                loopSilent = False
                onLog?.Invoke("Fine silenzio loopback.")
            End If
        End If
    End Sub

    ' Applica un guadagno (0..2) al buffer PCM (IEEE-float 32 o Int16). 
    ' usa un buffer di supporto "scratch" per ridurre GC.
    Private Function ApplyGainToBuffer(src As Byte(), bytes As Integer, fmt As WaveFormat, gain As Single, ByRef scratch As Byte()) As Byte()
        ' Se nessun dato o gain ~1, non facciamo nulla
        If bytes <= 0 OrElse Math.Abs(gain - 1.0F) < 0.0001F Then
            ' When there is no data or the gain is within 0.0001 of 1, the caller's own array
            ' comes back. A caller that then clears the result clears the capture buffer itself.
            Return src
        End If

        ' Prepara scratch della stessa dimensione
        If scratch Is Nothing OrElse scratch.Length < bytes Then
            ' The scratch array only grows and is reused on later calls, so it can be longer than
            ' bytes. Callers must write exactly bytes bytes, not the array length. The returned
            ' array is only valid until the next call with the same scratch.
            ReDim scratch(bytes - 1)
        End If

        ' Float samples are clamped to -1..1 after the gain. For example, 0.8 times 1.5 gives 1.0.
        If fmt.Encoding = WaveFormatEncoding.IeeeFloat AndAlso fmt.BitsPerSample = 32 Then
            ' float32
            Dim sampleCount = bytes \ 4
            Dim idx = 0
            For i = 0 To sampleCount - 1
                Dim f = BitConverter.ToSingle(src, idx)
                f *= gain
                ' clamp -1..1
                If f > 1.0F Then f = 1.0F
                If f < -1.0F Then f = -1.0F
                Dim bytesOut = BitConverter.GetBytes(f)
                Buffer.BlockCopy(bytesOut, 0, scratch, idx, 4)
                idx += 4
            Next
            Return scratch

        ElseIf fmt.BitsPerSample = 16 AndAlso fmt.Encoding = WaveFormatEncoding.Pcm Then
            ' PCM 16-bit
            Dim sampleCount = bytes \ 2
            Dim idx = 0
            For i = 0 To sampleCount - 1
                Dim s = BitConverter.ToInt16(src, idx)
                ' For example, 20000 times 2 gives 40000, which is clamped to 32767.
                Dim v = CInt(s * gain)
                If v > Short.MaxValue Then v = Short.MaxValue
                If v < Short.MinValue Then v = Short.MinValue
                Dim bytesOut = BitConverter.GetBytes(CShort(v))
                scratch(idx) = bytesOut(0)
                scratch(idx + 1) = bytesOut(1)
                idx += 2
            Next
            Return scratch

        Else
            ' Formato non gestito: restituisci src invariato
            Return src
        End If
    End Function


    ' Calcolo picco (dBFS) da buffer in float32 o int16
    Private Function ComputePeakDb(buf As Byte(), bytes As Integer, fmt As WaveFormat) As Single?
        ' An empty buffer returns Nothing, so meters and events skip it.
        If bytes <= 0 Then Return Nothing

        Dim peakLin As Double = 0.0
        ' The per-channel maxima are combined by taking the largest, so the result is the peak of
        ' the loudest channel.
        If fmt.Encoding = WaveFormatEncoding.IeeeFloat AndAlso fmt.BitsPerSample = 32 Then
            Dim sampleCount As Integer = bytes \ 4
            Dim ch = fmt.Channels
            For c = 0 To ch - 1
                Dim peak As Double = 0.0
                For i = c To sampleCount - 1 Step ch
                    Dim f As Single = BitConverter.ToSingle(buf, i * 4)
                    Dim a As Double = Math.Abs(f)
                    If a > peak Then peak = a
                Next
                If peak > peakLin Then peakLin = peak
            Next
        ElseIf fmt.BitsPerSample = 16 Then
            Dim sampleCount As Integer = bytes \ 2
            Dim ch = fmt.Channels
            For c = 0 To ch - 1
                Dim peak As Double = 0.0
                For i = c To sampleCount - 1 Step ch
                    ' Divides by 32767, so -32768 gives slightly more than 1. The 0 dB clamp below
                    ' covers this.
                    Dim s As Double = BitConverter.ToInt16(buf, i * 2) / 32767.0
                    Dim a As Double = Math.Abs(s)
                    If a > peak Then peak = a
                Next
                If peak > peakLin Then peakLin = peak
            Next
        Else
            Return Nothing
        End If

        ' Below 1e-7, about -140 dB, the -90 floor is returned directly. For example, 0.5 gives
        ' about -6.02 dB and 0.001 gives -60 dB.
        If peakLin <= 0.0000001 Then Return -90.0F
        Dim db = 20.0 * Math.Log10(peakLin)

        ' CLAMP in [-90 .. 0] così non sfori mai i bound della ProgressBar
        ' The result is clamped to -90..0 because the meter range is fixed to that span.
        Return CSng(Math.Max(-90.0, Math.Min(0.0, db)))

    End Function


    ' ====== STOP & EXPORT ======
    Public Sub StopRecording(Optional logCb As Action(Of String) = Nothing, Optional onReady As Action = Nothing, Optional onDone As Action = Nothing, Optional onProgress As Action(Of Integer) = Nothing)

        ' Rebind eventi se la UI passa nuovi callback a metà registrazione
        If onReady IsNot Nothing Then onRecordingReady = onReady
        If onDone IsNot Nothing Then onRecordingDone = onDone

        ' With nothing recording, only the callbacks passed to this call run, not the stored ones.
        ' The caller's UI still gets ready and done.
        If Not IsRecording Then
            ' Se non c'è registrazione, segna comunque "done".
            onReady?.Invoke()
            onDone?.Invoke()
            Return
        End If

        ' The callbacks passed in are already stored above. While a stop or an auto-start segment
        ' export is in progress, a pool thread waits for it to end and then, if still recording, makes
        ' this call again.
        If stopping Then
            ThreadPool.QueueUserWorkItem(Sub(a)
                                             While stopping
                                                 Thread.Sleep(50)
                                             End While
                                             ' A stop that has ended the recording meanwhile leaves nothing to do.
                                             If IsRecording Then StopRecording(logCb, onReady, onDone, onProgress)
                                         End Sub)
            Return
        End If

        ' Ferma timer inattività al momento dello stop
        StopInactivityTimer()

        ' --- Soft stop (opzionale): coda per i fade-out ---
        Dim softTailMs As Integer = 0
        Try
            ' The soft tail keeps the captures writing for FadeOutMs after the stop request, so
            ' the fade-out covers audio recorded after the request instead of eating into earlier
            ' audio.
            If My.Settings.FadeOutEnabled AndAlso My.Settings.FadeOutSoftStop Then
                softTailMs = Math.Max(0, My.Settings.FadeOutMs)
            End If
        Catch
            softTailMs = 0
        End Try

        ' stopping is set before the thread starts, so a second StopRecording call waits at the
        ' stopping check.
        stopping = True

        ' Aggiorna manifest per export
        Try
            If currentManifest IsNot Nothing Then
                RecoveryManager.UpdateManifestState(currentManifest, "EXPORTING")
            End If
        Catch
        End Try

        ' A background thread does not keep the process alive, so an export in progress ends if
        ' the process exits.
        Dim t As New Thread(Sub()
                                Try
                                    ' Coda di soft stop (aspetta mentre continuano a scrivere i granelli del fade-out)
                                    If softTailMs > 0 Then
                                        logCb?.Invoke($"Soft stop: attendo {softTailMs} ms per la coda di fade-out...")
                                        ' The wait is split into 50 ms slices so it can end early
                                        ' if the captures disappear. For example, 1500 ms is 30
                                        ' slices.
                                        Dim waitedMs As Integer = softTailMs
                                        While waitedMs > 0
                                            Dim slice = Math.Min(50, waitedMs)
                                            Thread.Sleep(slice)
                                            waitedMs -= slice
                                            ' Se nel frattempo qualcosa ha chiuso il writer/capture, esci dal wait
                                            If micCapture Is Nothing AndAlso loopCapture Is Nothing Then Exit While
                                        End While
                                    End If
                                    ' Stop e dispose catture/writer
                                    Try : micCapture?.StopRecording() : Catch : End Try
                                    ' Captures are stopped before they are disposed or set to
                                    ' Nothing. Setting them to Nothing makes IsRecording false
                                    ' before the export starts.
                                    Try : loopCapture?.StopRecording() : Catch : End Try
                                    Try : micCapture?.Dispose() : Catch : End Try
                                    micCapture = Nothing
                                    Try : loopCapture?.Dispose() : Catch : End Try
                                    loopCapture = Nothing

                                    ' Cleanup microfoni aggiuntivi
                                    CleanupAdditionalMicrophones()

                                    ' Writers are closed only after the captures have stopped, so
                                    ' no callback writes into a disposed writer. The capture
                                    ' handlers check for Nothing.
                                    SafeDisposeWriter(micWriter)
                                    micWriter = Nothing
                                    SafeDisposeWriter(loopWriter)
                                    loopWriter = Nothing

                                    ' De-inizializza l'auto-rec detector
                                    Try
                                        If triggerDetector IsNot Nothing Then
                                            RemoveHandler triggerDetector.TriggerActivated, AddressOf OnAutoRecTriggerActivated
                                            RemoveHandler triggerDetector.TriggerReleased, AddressOf OnAutoRecTriggerReleased
                                            triggerDetector = Nothing
                                        End If
                                    Catch ex As Exception
                                        Logger.Error($"Errore cleanup trigger detector: {ex.Message}", "AutoRec")
                                    End Try
                                    Try
                                        If preRollBuffer IsNot Nothing Then
                                            preRollBuffer.Clear()
                                            preRollBuffer = Nothing
                                        End If
                                    Catch ex As Exception
                                        Logger.Error($"Errore cleanup pre-roll buffer: {ex.Message}", "AutoRec")
                                    End Try
                                    isWaitingForTrigger = False
                                    autoRecTriggerActivated = False
                                    isAutoPaused = False
                                    autoPauseTriggeredByDetector = False
                                    autoRecConfig = Nothing
                                    Logger.Info("Auto-rec: cleanup completato", "AutoRec")

                                    ' Chiudi writers microfoni aggiuntivi
                                    For Each addMicWriter In additionalMicWriters
                                        SafeDisposeWriter(addMicWriter)
                                    Next
                                    additionalMicWriters.Clear()

                                    ' Notifica Ready PRIMA di iniziare l'export
                                    onReady?.Invoke()

                                    ' --- Export da file temporanei con ProgressBar ---
                                    Dim outFiles As List(Of String)
                                    ' The export reads tempMicPath, tempLoopPath and
                                    ' additionalTempMicPaths as they are now. After an auto-start
                                    ' segment these are the newest segment's files.
                                    If recSaveMode = SaveMode.Separate Then
                                        outFiles = ExportSeparateFromDisk(tempMicPath, tempLoopPath, outputFolder, outputFormat, bitrate, logCb, onProgress)
                                    Else
                                        outFiles = ExportMergedFromDisk(tempMicPath, tempLoopPath, outputFolder, outputFormat, bitrate, logCb, onProgress)
                                    End If

                                    logCb?.Invoke("Operazione completata.")
                                    onSpeak?.Invoke(Localization.T("Say_ExportDone"))
                                    For Each f In outFiles
                                        onLog?.Invoke("Creato: " & f)
                                    Next

                                    ' Pulizia temporanei
                                    SafeDeleteNoRetry(tempMicPath)
                                    SafeDeleteNoRetry(tempLoopPath)
                                    For Each tmpPath In additionalTempMicPaths
                                        SafeDeleteNoRetry(tmpPath)
                                    Next
                                    additionalTempMicPaths.Clear()

                                    ' Elimina manifest dopo export completato con successo
                                    Try
                                        If currentManifest IsNot Nothing Then
                                            ' The state is set to completed before the manifest is
                                            ' deleted. If the delete fails, the remaining manifest
                                            ' is marked as completed.
                                            RecoveryManager.UpdateManifestState(currentManifest, "COMPLETED")
                                            RecoveryManager.DeleteManifest(currentManifest)
                                            currentManifest = Nothing
                                            logCb?.Invoke("Recovery: manifest eliminato dopo export completato")
                                        End If
                                    Catch ex As Exception
                                        logCb?.Invoke("Recovery: errore eliminazione manifest - " & ex.Message)
                                    End Try

                                    ' Directory.Delete with True removes the whole session folder,
                                    ' including any file the single deletes above missed.
                                    SafeDeleteDirNoRetry(tempDir)

                                Catch ex As Exception
                                    logCb?.Invoke("Errore in chiusura/esportazione: " & ex.Message)
                                Finally
                                    ' Notifica "tutto finito"
                                    onDone?.Invoke()
                                    ' stopping is reset in Finally, so a failed export still
                                    ' allows a later stop.
                                    stopping = False
                                End Try
                            End Sub) With {.IsBackground = True}
        t.Start()
    End Sub

    ''' <summary>
    ''' Pairs with the MediaFoundationApi.Startup calls made at recording and test start.
    ''' </summary>
    Public Sub DisposeEngine()
        Try : MediaFoundationApi.Shutdown() : Catch : End Try
    End Sub

    ' ====== HELPERS: pulizia e dispose temp ======
    Public Sub ForceStop()
        ' Interruzione anticipata: stop immediato delle catture, cleanup e ricostruzione
        ' per ripristinare lo stato Ready senza effettuare export
        _isPaused = False

        ' Ferma timer inattività
        StopInactivityTimer()

        ' ForceStop può anche essere generato da evento utente
        ' quindi NON eliminiamo il manifest, ma lo marchiamo come "recording" 
        ' per permettere recovery futuro se il file è interrotto
        Try
            ' ForceStop keeps the manifest, marked as recording, while deleting the temp files
            ' below. It calls no ready or done callbacks.
            If currentManifest IsNot Nothing Then
                ' Aggiorna lo stato in "RECORDING" per permettere recovery
                RecoveryManager.UpdateManifestState(currentManifest, "RECORDING")
                Logger.Info("Recovery: manifest preservato per recovery dopo ForceStop", "Recovery")
            End If
        Catch
        End Try

        Try : micCapture?.StopRecording() : Catch : End Try
        Try : loopCapture?.StopRecording() : Catch : End Try
        Try : micCapture?.Dispose() : Catch : End Try
        micCapture = Nothing
        Try : loopCapture?.Dispose() : Catch : End Try
        loopCapture = Nothing

        ' Cleanup microfoni aggiuntivi
        CleanupAdditionalMicrophones()

        SafeDisposeWriter(micWriter) : micWriter = Nothing
        SafeDisposeWriter(loopWriter) : loopWriter = Nothing

        SafeDeleteNoRetry(tempMicPath)
        SafeDeleteNoRetry(tempLoopPath)
        For Each tmpPath In additionalTempMicPaths
            SafeDeleteNoRetry(tmpPath)
        Next
        additionalTempMicPaths.Clear()
        SafeDeleteDirNoRetry(tempDir)

        ' NON eliminare currentManifest qui!
        ' Mantiene la sessione in "RECORDING" per recovery futuro
    End Sub

    ''' <summary>
    ''' ForceStop specifico per auto-rec: ferma completamente TUTTO,
    ''' inclusi detector, preroll, e cicli loop, senza aspettare export
    ''' </summary>
    Private Sub ForceStopAutoRec()
        ' A full teardown with no export: detector, pre-roll, captures, writers, temp files and
        ' manifest. It invokes the stored ready and done callbacks even when an error occurs.
        Try
            Logger.Info("ForceStopAutoRec: Arresto completo senza export", "AutoRec")

            ' Reset flags
            _isPaused = False
            ' Flags are cleared first so capture callbacks still arriving skip writing and the
            ' detector paths.
            stopping = False
            isWaitingForTrigger = False
            autoRecTriggerActivated = False
            isAutoPaused = False
            autoPauseTriggeredByDetector = False

            ' Ferma timer inattività
            StopInactivityTimer()

            ' Cleanup completo: detector, preroll, config
            Try
                If triggerDetector IsNot Nothing Then
                    RemoveHandler triggerDetector.TriggerActivated, AddressOf OnAutoRecTriggerActivated
                    RemoveHandler triggerDetector.TriggerReleased, AddressOf OnAutoRecTriggerReleased
                    triggerDetector = Nothing
                End If
            Catch ex As Exception
                Logger.Error($"Errore cleanup trigger detector: {ex.Message}", "AutoRec")
            End Try

            Try
                If preRollBuffer IsNot Nothing Then
                    preRollBuffer.Clear()
                    preRollBuffer = Nothing
                End If
            Catch ex As Exception
                Logger.Error($"Errore cleanup pre-roll buffer: {ex.Message}", "AutoRec")
            End Try

            autoRecConfig = Nothing
            Logger.Info("Auto-rec: cleanup completato", "AutoRec")

            ' Ferma le catture
            Try : micCapture?.StopRecording() : Catch : End Try
            Try : loopCapture?.StopRecording() : Catch : End Try

            ' Ferma microfoni aggiuntivi
            For Each addMicCapture In additionalMicCaptures
                Try : addMicCapture?.StopRecording() : Catch : End Try
            Next

            ' Dispose captures
            Try : micCapture?.Dispose() : Catch : End Try
            micCapture = Nothing
            Try : loopCapture?.Dispose() : Catch : End Try
            loopCapture = Nothing

            ' Cleanup microfoni aggiuntivi (dispose + clear)
            CleanupAdditionalMicrophones()

            ' Chiudi i writers mic/loop principali
            SafeDisposeWriter(micWriter) : micWriter = Nothing
            SafeDisposeWriter(loopWriter) : loopWriter = Nothing

            ' Chiudi writers microfoni aggiuntivi
            For Each addMicWriter In additionalMicWriters
                SafeDisposeWriter(addMicWriter)
            Next
            additionalMicWriters.Clear()

            ' Elimina file e directory
            SafeDeleteNoRetry(tempMicPath)
            SafeDeleteNoRetry(tempLoopPath)
            For Each tmpPath In additionalTempMicPaths
                SafeDeleteNoRetry(tmpPath)
            Next
            additionalTempMicPaths.Clear()
            SafeDeleteDirNoRetry(tempDir)

            ' Elimina manifest per auto-rec
            Try
                If currentManifest IsNot Nothing Then
                    ' Unlike ForceStop, this deletes the manifest, so recovery does not offer the
                    ' discarded session.
                    RecoveryManager.DeleteManifest(currentManifest)
                    currentManifest = Nothing
                    Logger.Info("Recovery: manifest eliminato dopo ForceStopAutoRec", "Recovery")
                End If
            Catch ex As Exception
                Logger.Warning($"Recovery: errore eliminazione manifest - {ex.Message}", "Recovery")
            End Try

            onLog?.Invoke("Auto-rec: registrazione fermata completamente")
            Logger.Info("ForceStopAutoRec completato", "AutoRec")

            ' Invoca callback "pronto" e "done" per ripristinare UI
            Try
                onRecordingReady?.Invoke()
                Logger.Info("ForceStopAutoRec: onRecordingReady invocata", "AutoRec")
            Catch ex As Exception
                Logger.Warning($"Errore invocazione onRecordingReady: {ex.Message}", "AutoRec")
            End Try

            Try
                onRecordingDone?.Invoke()
                Logger.Info("ForceStopAutoRec: onRecordingDone invocata", "AutoRec")
            Catch ex As Exception
                Logger.Warning($"Errore invocazione onRecordingDone: {ex.Message}", "AutoRec")
            End Try

        Catch ex As Exception
            Logger.Error($"Errore ForceStopAutoRec: {ex.Message}", "AutoRec")
            ' Tenta di invocare i callback anche in caso di errore
            Try
                onRecordingReady?.Invoke()
                onRecordingDone?.Invoke()
            Catch : End Try
        End Try
    End Sub

    ' Disposer sicuro per WaveFileWriter
    Private Sub SafeDisposeWriter(w As WaveFileWriter)
        ' A WaveFileWriter writes its final RIFF and data sizes on Dispose. Errors are swallowed
        ' so cleanup goes on.
        If w Is Nothing Then Return
        Try
            ' Flush esplicito per evitare truncamento header/dati su Windows
            Try : w.Flush() : Catch : End Try
            w.Dispose()
        Catch : End Try
    End Sub

    ' Delete senza retry (ForceStop non deve bloccare la UI)
    Private Sub SafeDeleteNoRetry(filePath As String)
        ' Null or empty paths and files that are already gone are ignored. Errors are swallowed
        ' with no retry.
        If String.IsNullOrEmpty(filePath) Then Return
        Try
            If File.Exists(filePath) Then File.Delete(filePath)
        Catch : End Try
    End Sub
    ' Delete directory senza retry
    Private Sub SafeDeleteDirNoRetry(folder As String)
        If String.IsNullOrEmpty(folder) Then Return
        Try
            ' Deletes recursively. Errors, for example a file still locked, leave the folder in
            ' place.
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Catch : End Try
    End Sub

    ''' <summary>
    ''' Esporta dalla memoria le tracce separate (float32 @48k stereo).
    ''' Mic → FX mic + fade-in/out, Loop → fade-in/out, BG → fade-in/out.
    ''' Poi applica DuckingSampleProvider sul BG usando il mix mic+loop come controllo.
    ''' Questo garantisce identity-duck anche nei separati.
    ''' </summary>
    Private Function ExportSeparateFromMemory(micBytes As Byte(), loopBytes As Byte(), outDir As String, fmt As String, kbps As Integer, logCb As Action(Of String)) As List(Of String)
        ' Output coerente con mode=Separate: MIC ed eventuale LOOP, + BG nello stesso dir
        Dim outputs As New List(Of String)()
        Dim baseName As String = BuildBaseName("SEP")
        Dim ext As String = GetExt(fmt)
        Dim outMic = GetUniqueFilePath(Path.Combine(outDir, $"{baseName}_MIC{ext}"))
        Dim outLoop = GetUniqueFilePath(Path.Combine(outDir, $"{baseName}_LOOP{ext}"))

        ' --- scrivi MIC ---
        Dim micLenSamples As Long
        Using msMic As New MemoryStream(micBytes, writable:=False)
            Using readerMic As New WaveFileReader(msMic)

                Dim durMic = readerMic.TotalTime
                ' Samples at 48 kHz stereo from the duration. For example, 10 s gives 960000.
                micLenSamples = CLng(durMic.TotalSeconds * 48000.0 * 2.0)
                EnsureFxConfigured48k2() ' assicurati che il motore FX sia pronto (48k stereo)
                Dim micProv As ISampleProvider =
                    New MicFxWrapper(ToFloat48kStereoProvider(readerMic, micInputMode), fx)

                ' Applica fade MIC (IN all'inizio, OUT alla fine)
                Dim micWithFx As ISampleProvider = ApplyFadesIfAny(micProv, micLenSamples)

                If My.Settings.FadeInEnabled OrElse My.Settings.FadeOutEnabled Then
                    If logCb IsNot Nothing Then
                        logCb.Invoke($"[Separate] MIC: applico fade IN={If(My.Settings.FadeInEnabled, My.Settings.FadeInMs & "ms", "no")}, OUT={If(My.Settings.FadeOutEnabled, My.Settings.FadeOutMs & "ms", "no")}.")
                    End If
                End If

                If fmt.Equals("WAV", StringComparison.OrdinalIgnoreCase) Then
                    WriteWav16(outMic, micWithFx)
                Else
                    Dim wvMic = ToWave16(micWithFx)
                    EncodeToCompressed(wvMic, outMic, fmt, kbps, logCb)
                End If
            End Using
        End Using

        ' --- scrivi LOOP ---
        Using msLoop As New MemoryStream(loopBytes, writable:=False)
            Using readerLoop As New WaveFileReader(msLoop)
                Dim durLoop = readerLoop.TotalTime
                Dim loopLenSamples As Long = CLng(durLoop.TotalSeconds * 48000.0 * 2.0)

                Dim loopProv As ISampleProvider = ToFloat48kStereoProvider(readerLoop, "Stereo")

                ' Applica fade LOOP (IN all'inizio, OUT alla fine)
                Dim loopWithFades As ISampleProvider = ApplyFadesIfAny(loopProv, loopLenSamples)

                If My.Settings.FadeInEnabled OrElse My.Settings.FadeOutEnabled Then
                    If logCb IsNot Nothing Then
                        logCb.Invoke($"[Separate] LOOP: applico fade IN={If(My.Settings.FadeInEnabled, My.Settings.FadeInMs & "ms", "no")}, OUT={If(My.Settings.FadeOutEnabled, My.Settings.FadeOutMs & "ms", "no")}.")
                    End If
                End If

                If fmt.Equals("WAV", StringComparison.OrdinalIgnoreCase) Then
                    WriteWav16(outLoop, loopWithFades)
                Else
                    Dim wvLoop = ToWave16(loopWithFades)
                    EncodeToCompressed(wvLoop, outLoop, fmt, kbps, logCb)
                End If
            End Using
        End Using


        outputs.Add(outMic)
        outputs.Add(outLoop)

        ' --- scrivi BG + ducking reale (se presente) ---
        Dim bgPath As String = My.Settings.BgFilePath
        If Not String.IsNullOrWhiteSpace(bgPath) AndAlso File.Exists(bgPath) Then
            Dim outFileBg = GetUniqueFilePath(Path.Combine(outDir, $"{baseName}_BG{ext}"))

            ' Calcola lunghezza target usando le durate delle tracce mic/loop
            Dim micDurInfo As TimeSpan
            Using msMic As New MemoryStream(micBytes, writable:=False)
                Using readerMic As New WaveFileReader(msMic)
                    micDurInfo = readerMic.TotalTime
                End Using
            End Using
            Dim loopDurInfo As TimeSpan
            Using msLoop As New MemoryStream(loopBytes, writable:=False)
                Using readerLoop As New WaveFileReader(msLoop)
                    loopDurInfo = readerLoop.TotalTime
                End Using
            End Using
            Dim maxDuration = If(micDurInfo > loopDurInfo, micDurInfo, loopDurInfo)
            ' The BG covers the longer of the two tracks.
            Dim lenSamples As Long = CLng(maxDuration.TotalSeconds * 48000.0 * 2.0)

            ' Ricostruisci mic+loop provider per il ducking (identico logica a merged)
            Using msMic As New MemoryStream(micBytes, writable:=False)
                Using msLoop As New MemoryStream(loopBytes, writable:=False)
                    Using readerMic As New WaveFileReader(msMic)
                        Using readerLoop As New WaveFileReader(msLoop)
                            Dim micProv48 As ISampleProvider = ToFloat48kStereoProvider(readerMic, micInputMode)
                            Dim loopProv48 As ISampleProvider = ToFloat48kStereoProvider(readerLoop, Nothing)
                            Dim controlSource As ISampleProvider = BuildFinalDuckingControl(micProv48, loopProv48)

                            ' Ducking BG con controllo identico al merged (mic+loop)
                            Dim bgWithDuck As ISampleProvider = BuildBackgroundProvider(controlSource, lenSamples)
                            If bgWithDuck IsNot Nothing Then
                                If My.Settings.FadeInEnabled OrElse My.Settings.FadeOutEnabled Then
                                    If logCb IsNot Nothing Then logCb.Invoke($"[Separate] BG: applico fade IN={If(My.Settings.FadeInEnabled, My.Settings.FadeInMs & "ms", "no")}, OUT={If(My.Settings.FadeOutEnabled, My.Settings.FadeOutMs & "ms", "no")} + ducking mic+loop.")
                                Else
                                    If logCb IsNot Nothing Then logCb.Invoke("[Separate] BG: ducking migliorato (mic+loop) attivo.")
                                End If
                                bgWithDuck = ApplyFadesIfAny(bgWithDuck, lenSamples)

                                If fmt.Equals("WAV", StringComparison.OrdinalIgnoreCase) Then
                                    WriteWav16(outFileBg, bgWithDuck)
                                Else
                                    Dim wvBg = ToWave16(bgWithDuck)
                                    EncodeToCompressed(wvBg, outFileBg, fmt, kbps, logCb)
                                End If
                                outputs.Add(outFileBg)
                            End If
                        End Using
                    End Using
                End Using
            End Using
        End If

        Return outputs
    End Function

    ''' <summary>
    ''' Esporta da disco MIC principale, microfoni aggiuntivi, LOOP e BG (con ducking) in file separati.
    ''' Il ducking del BG si basa sul mix di tutti i mic + loop.
    ''' Include fade-in/out su tutte le tracce.
    ''' </summary>
    Public Function ExportSeparateFromDisk(micPath As String, loopPath As String, outDir As String, fmt As String, kbps As Integer, logCb As Action(Of String), progressCb As Action(Of Integer)) As List(Of String)
        ' Progress runs 5, 10, 25, the extra mics, 45, 75, 95 and 100. Callers pass Nothing to
        ' skip it.
        Dim outputs As New List(Of String)()
        Dim baseName As String = BuildBaseName("SEP")
        Dim ext As String = GetExt(fmt)

        Directory.CreateDirectory(outDir)

        ' 5% - Inizio preparazione file
        If progressCb IsNot Nothing Then progressCb(5)

        ' --- Scrivi MIC ---
        Dim outMic = GetUniqueFilePath(Path.Combine(outDir, $"{baseName}_MIC{ext}"))
        Dim micLenSamples As Long

        Using readerMic As New WaveFileReader(micPath)
            ' 10% - Primo file letto
            If progressCb IsNot Nothing Then progressCb(10)

            Dim durMic = readerMic.TotalTime
            ' For example, a 12.5 s file gives 1200000 samples for the fade lengths.
            micLenSamples = CLng(durMic.TotalSeconds * 48000.0 * 2.0)
            EnsureFxConfigured48k2() ' assicurati che il motore FX sia pronto (48k stereo)
            Dim micProv As ISampleProvider = New MicFxWrapper(ToFloat48kStereoProvider(readerMic, micInputMode), fx)
            ' Applica fade MIC (IN all'inizio, OUT alla fine)
            Dim micWithFx As ISampleProvider = ApplyFadesIfAny(micProv, micLenSamples)

            If My.Settings.FadeInEnabled OrElse My.Settings.FadeOutEnabled Then
                If logCb IsNot Nothing Then
                    logCb.Invoke($"[Separate] MIC principale: applico fade IN={If(My.Settings.FadeInEnabled, My.Settings.FadeInMs & "ms", "no")}, OUT={If(My.Settings.FadeOutEnabled, My.Settings.FadeOutMs & "ms", "no")}.")
                End If
            End If

            If fmt.Equals("WAV", StringComparison.OrdinalIgnoreCase) Then
                WriteWav16(outMic, micWithFx)
            Else
                Dim wvMic = ToWave16(micWithFx)
                EncodeToCompressed(wvMic, outMic, fmt, kbps, logCb)
            End If

            outputs.Add(outMic)
            If logCb IsNot Nothing Then logCb.Invoke($"Esportato: {Path.GetFileName(outMic)}")

        End Using

        ' 25% - MIC principale esportato
        If progressCb IsNot Nothing Then progressCb(25)

        ' --- Scrivi microfoni aggiuntivi ---
        If additionalTempMicPaths.Count > 0 Then
            If logCb IsNot Nothing Then logCb.Invoke($"Esportazione {additionalTempMicPaths.Count} microfoni aggiuntivi...")

            Dim micCounter As Integer = 2
            ' Splits 20 points among the extra mics. For example, with 3 mics each step is 6,
            ' giving 31, 37 and 43, then 45.
            Dim progressStep As Integer = 20 \ Math.Max(1, additionalTempMicPaths.Count) ' Distribuisci 20% tra tutti i mic

            For Each addMicPath In additionalTempMicPaths
                ' A missing file still uses up its number, so output names keep matching the mic
                ' numbers.
                If Not File.Exists(addMicPath) Then
                    If logCb IsNot Nothing Then logCb.Invoke($"Warning: file temporaneo mic{micCounter} non trovato")
                    micCounter += 1
                    Continue For
                End If

                Try
                    ' Extra mic outputs are named MIC2, MIC3 and so on after the main MIC file.
                    Dim outAddMic = GetUniqueFilePath(Path.Combine(outDir, $"{baseName}_MIC{micCounter}{ext}"))

                    Using readerAddMic As New WaveFileReader(addMicPath)
                        Dim durAddMic = readerAddMic.TotalTime
                        Dim addMicLenSamples As Long = CLng(durAddMic.TotalSeconds * 48000.0 * 2.0)

                        Dim addMicProv As ISampleProvider = New MicFxWrapper(ToFloat48kStereoProvider(readerAddMic, micInputMode), fx)
                        Dim addMicWithFx As ISampleProvider = ApplyFadesIfAny(addMicProv, addMicLenSamples)

                        If fmt.Equals("WAV", StringComparison.OrdinalIgnoreCase) Then
                            WriteWav16(outAddMic, addMicWithFx)
                        Else
                            Dim wvAddMic = ToWave16(addMicWithFx)
                            EncodeToCompressed(wvAddMic, outAddMic, fmt, kbps, logCb)
                        End If

                        outputs.Add(outAddMic)
                        If logCb IsNot Nothing Then logCb.Invoke($"Esportato: {Path.GetFileName(outAddMic)}")
                    End Using

                Catch ex As Exception
                    If logCb IsNot Nothing Then logCb.Invoke($"Errore export mic{micCounter}: {ex.Message}")
                End Try

                ' Aggiorna progresso per ogni microfono aggiuntivo
                If progressCb IsNot Nothing Then progressCb(25 + (micCounter - 1) * progressStep)
                micCounter += 1
            Next
        End If

        ' 45% - Microfoni aggiuntivi esportati  
        If progressCb IsNot Nothing Then progressCb(45)

        ' --- Scrivi LOOP ---
        Dim outLoop = GetUniqueFilePath(Path.Combine(outDir, $"{baseName}_LOOP{ext}"))

        Using readerLoop As New WaveFileReader(loopPath)
            Dim durLoop = readerLoop.TotalTime
            Dim loopLenSamples As Long = CLng(durLoop.TotalSeconds * 48000.0 * 2.0)

            Dim loopProv As ISampleProvider = ToFloat48kStereoProvider(readerLoop, "Stereo") ' LOOP fisso stereo
            Dim loopWithFades As ISampleProvider = ApplyFadesIfAny(loopProv, loopLenSamples)

            If My.Settings.FadeInEnabled OrElse My.Settings.FadeOutEnabled Then
                If logCb IsNot Nothing Then
                    logCb.Invoke($"[Separate] LOOP: applico fade IN={If(My.Settings.FadeInEnabled, My.Settings.FadeInMs & "ms", "no")}, OUT={If(My.Settings.FadeOutEnabled, My.Settings.FadeOutMs & "ms", "no")}.")
                End If
            End If

            If fmt.Equals("WAV", StringComparison.OrdinalIgnoreCase) Then
                WriteWav16(outLoop, loopWithFades)
            Else
                Dim wvLoop = ToWave16(loopWithFades)
                EncodeToCompressed(wvLoop, outLoop, fmt, kbps, logCb)
            End If

            outputs.Add(outLoop)
            If logCb IsNot Nothing Then logCb.Invoke($"Esportato: {Path.GetFileName(outLoop)}")
        End Using

        ' 75% - LOOP esportato
        If progressCb IsNot Nothing Then progressCb(75)

        ' --- Scrivi BG + ducking reale (se presente) ---
        Dim bgPath As String = My.Settings.BgFilePath
        If Not String.IsNullOrWhiteSpace(bgPath) AndAlso File.Exists(bgPath) Then
            Dim outBgFile = GetUniqueFilePath(Path.Combine(outDir, $"{baseName}_BG{ext}"))
            Dim maxLenSamples As Long

            ' Sorgente di controllo combinando tutte le catture microfono + loop
            Dim sources As New List(Of ISampleProvider)
            ' The readers under the sources, closed with them at the end.
            Dim readers As New List(Of WaveFileReader)

            ' Aggiungi primary mic
            Dim primaryReader As New WaveFileReader(micPath)
            readers.Add(primaryReader)
            sources.Add(ToFloat48kStereoProvider(primaryReader, micInputMode))

            ' Aggiungi tutte le catture dei microfoni aggiuntivi
            For Each addMicPath In additionalTempMicPaths
                If File.Exists(addMicPath) Then
                    Try
                        Dim addMicReader As New WaveFileReader(addMicPath)
                        readers.Add(addMicReader)
                        Dim addMicProvider = ToFloat48kStereoProvider(addMicReader, micInputMode)
                        sources.Add(addMicProvider)
                    Catch
                        ' Continua se un mic fallisce
                    End Try
                End If
            Next

            ' Aggiungi loop
            Dim loopReader As New WaveFileReader(loopPath)
            readers.Add(loopReader)
            sources.Add(ToFloat48kStereoProvider(loopReader, Nothing))

            ' Combina tutti con mixing
            Dim combinedSource As ISampleProvider = Nothing
            ' The list always holds at least the main mic and the loop, so the mixer branch is the
            ' normal path.
            If sources.Count = 1 Then
                combinedSource = sources(0)
            ElseIf sources.Count > 1 Then
                ' ReadFully True keeps the control returning zeros after its sources end, so the
                ' BG truncation sets the end.
                combinedSource = New MixingSampleProvider(sources) With {.ReadFully = True}
            End If

            ' Lunghezza target dalla durata del loop
            Using readerLoop As New WaveFileReader(loopPath)
                Dim loopDuration As TimeSpan = readerLoop.TotalTime
                ' In separate mode the BG length follows the loop duration only.
                maxLenSamples = CLng(loopDuration.TotalSeconds * 48000.0 * 2.0)

                ' Ducking BG con controllo mic+loop
                Dim bgProc As ISampleProvider = BuildBackgroundProvider(combinedSource, maxLenSamples)
                If bgProc IsNot Nothing Then
                    bgProc = ApplyFadesIfAny(bgProc, maxLenSamples)

                    If fmt.Equals("WAV", StringComparison.OrdinalIgnoreCase) Then
                        WriteWav16(outBgFile, bgProc)
                    Else
                        Dim wvBg = ToWave16(bgProc)
                        EncodeToCompressed(wvBg, outBgFile, fmt, kbps, logCb)
                    End If

                    outputs.Add(outBgFile)
                    If logCb IsNot Nothing Then logCb.Invoke($"Esportato: {Path.GetFileName(outBgFile)}")
                End If
            End Using

            ' Sources that implement IDisposable are disposed, then the readers under them. Errors
            ' are ignored.
            For Each src In sources.Cast(Of Object)().Concat(readers)
                Try
                    If TypeOf src Is IDisposable Then
                        DirectCast(src, IDisposable).Dispose()
                    End If
                Catch : End Try
            Next
        End If

        ' 95% - BG esportato
        If progressCb IsNot Nothing Then progressCb(95)

        ' Elimina i file temporanei di input dopo la scrittura finale (anche nel separato)
        SafeDeleteNoRetry(micPath)
        ' The inputs are deleted here. The caller's later deletes find nothing and are ignored.
        SafeDeleteNoRetry(loopPath)

        ' Elimina anche i file temporanei dei microfoni aggiuntivi
        For Each tmpPath In additionalTempMicPaths
            SafeDeleteNoRetry(tmpPath)
        Next

        ' 100% - Export completato
        If progressCb IsNot Nothing Then progressCb(100)
        If logCb IsNot Nothing Then logCb.Invoke($"Export completato: {outputs.Count} file creati")

        Return outputs
    End Function

    Private Function ExportMergedFromMemory(micBytes As Byte(), loopBytes As Byte(), outDir As String, fmt As String, kbps As Integer, logCb As Action(Of String)) As List(Of String)
        Dim outputs As New List(Of String)()
        Dim baseName As String = BuildBaseName("MIX")
        Dim ext As String = GetExt(fmt)
        Dim outFile = GetUniqueFilePath(Path.Combine(outDir, baseName & ext))

        Using msMicMix As New MemoryStream(micBytes, writable:=False)
            Using msMicProc As New MemoryStream(micBytes, writable:=False)
                Using msLoopMix As New MemoryStream(loopBytes, writable:=False)
                    Using msLoopProc As New MemoryStream(loopBytes, writable:=False)
                        Using readerMixMic As New WaveFileReader(msMicMix)
                            Using readerProcMic As New WaveFileReader(msMicProc)
                                Using readerMixLoop As New WaveFileReader(msLoopMix)
                                    Using readerProcLoop As New WaveFileReader(msLoopProc)
                                        ' --- prepara source ---
                                        Dim micMixProv As ISampleProvider = ToFloat48kStereoProvider(readerMixMic, micInputMode)
                                        Dim micProcProv As ISampleProvider = ToFloat48kStereoProvider(readerProcMic, micInputMode)
                                        Dim loopMixProv As ISampleProvider = ToFloat48kStereoProvider(readerMixLoop, "Stereo")
                                        Dim loopProcProv As ISampleProvider = ToFloat48kStereoProvider(readerProcLoop, "Stereo")

                                        ' --- FX su processing mic ---
                                        EnsureFxConfigured48k2()
                                        Dim micProcWithFx As ISampleProvider = New MicFxWrapper(micProcProv, fx)

                                        ' --- lunghezza target = fino al termine del file più lungo ---
                                        Dim dur = If(readerMixMic.TotalTime > readerMixLoop.TotalTime,
                                                      readerMixMic.TotalTime, readerMixLoop.TotalTime)
                                        Dim lenSamples As Long = CLng(dur.TotalSeconds * 48000.0 * 2.0)

                                        ' --- sorgente di controllo per ducking (IDENTITY to produce ducking_gain(t)) ---
                                        Dim controlSource As ISampleProvider = BuildFinalDuckingControl(micMixProv, loopMixProv)
                                        Dim bgProvWithDuck As ISampleProvider = BuildBackgroundProvider(controlSource, lenSamples)
                                        Dim mixInputs As New List(Of ISampleProvider) From {micProcWithFx, loopProcProv}
                                        If bgProvWithDuck IsNot Nothing Then
                                            mixInputs.Add(bgProvWithDuck)
                                            ' Log conferma ducking attivo nel merged
                                            If logCb IsNot Nothing Then logCb.Invoke("[Merged] Ducking migliorato (mic+loop) attivo nel mix finale.")
                                        End If
                                        Dim mixer As New MixingSampleProvider(mixInputs)

                                        ' --- fade su uscita finale (IN/OUT) + master FX ---
                                        Dim final As ISampleProvider = New MasterFxWrapper(ApplyFadesIfAny(mixer, lenSamples), fx)

                                        If fmt.Equals("WAV", StringComparison.OrdinalIgnoreCase) Then
                                            WriteWav16(outFile, final)
                                        Else
                                            Dim wv = ToWave16(final)
                                            EncodeToCompressed(wv, outFile, fmt, kbps, logCb)
                                        End If
                                    End Using
                                End Using
                            End Using
                        End Using
                    End Using
                End Using
            End Using
        End Using

        outputs.Add(outFile)

        Return outputs
    End Function

    ''' <summary>
    ''' Esporta da disco il merge (mic+loop) con ducking reale.
    ''' Supporta microfoni aggiuntivi sommandoli al segnale principale.
    ''' Ducking unificato basato sul mix mic+loop.
    ''' </summary>
    Public Function ExportMergedFromDisk(micPath As String, loopPath As String, outDir As String, fmt As String, kbps As Integer, logCb As Action(Of String), progressCb As Action(Of Integer)) As List(Of String)
        ' The main mic and every extra mic get the mic FX and are mixed with the loop and the
        ' ducked BG. Master fades and master FX follow, then the result is cut to lenSamples.
        Dim outputs As New List(Of String)()
        Directory.CreateDirectory(outDir)

        ' Base name unificato per tutto il processo di export
        Dim baseName As String = BuildBaseName("MIX")
        Dim ext As String = GetExt(fmt)
        Dim outFile = GetUniqueFilePath(Path.Combine(outDir, baseName & ext))

        ' 10% - Inizio preparazione readers
        If progressCb IsNot Nothing Then progressCb(10)

        ' Each file gets two readers because every provider chain consumes its own stream
        ' position. If one reader fed both the mix and the ducking control, each would get
        ' alternating chunks of the audio.
        Using readerMixMic As New WaveFileReader(micPath)
            Using readerProcMic As New WaveFileReader(micPath)        ' per ProcWithFx
                Using readerMixLoop As New WaveFileReader(loopPath)
                    Using readerProcLoop As New WaveFileReader(loopPath)

                        ' 20% - Readers preparati
                        If progressCb IsNot Nothing Then progressCb(20)

                        ' Calcola la lunghezza target come durata massima tra mic e loop in campioni
                        Dim micLen As Long = EstimateOutSamples48k2(readerMixMic)
                        Dim loopLen As Long = EstimateOutSamples48k2(readerMixLoop)
                        ' Both lengths come from data bytes, not TotalTime. For example, mic
                        ' 960000 and loop 1440000 give 1440000 samples, which is 15 s at 48 kHz
                        ' stereo.
                        Dim lenSamples As Long = Math.Max(micLen, loopLen)
                        ' A negative or zero estimate becomes 0. Both truncation steps then leave
                        ' the output uncut.
                        If lenSamples <= 0 Then lenSamples = 0L

                        ' --- MIC principale: mantiene le DUE letture (mix e processing)
                        Dim micMixProv As ISampleProvider = ToFloat48kStereoProvider(readerMixMic, micInputMode)
                        Dim micProcProv As ISampleProvider = ToFloat48kStereoProvider(readerProcMic, micInputMode)
                        ' loopProv feeds the final mix. loopProcProv is the copy that goes into
                        ' the ducking control at the line adding it to allMicDuckSources.
                        Dim loopProv As ISampleProvider = ToFloat48kStereoProvider(readerMixLoop, "Stereo")
                        Dim loopProcProv As ISampleProvider = ToFloat48kStereoProvider(readerProcLoop, "Stereo")

                        ' --- MIC processing con FX ---
                        EnsureFxConfigured48k2()
                        Dim micProcWithFx As ISampleProvider = New MicFxWrapper(micProcProv, fx)

                        ' 40% - Audio principale CARICATO completato
                        If progressCb IsNot Nothing Then progressCb(40)

                        ' --- Gestione microfoni aggiuntivi PRIMA del mixer ---
                        ' Lista per raccogliere TUTTI i microfoni (process + duck)
                        Dim allMicProcSources As New List(Of ISampleProvider)
                        Dim allMicDuckSources As New List(Of ISampleProvider)
                        ' The extra mics' readers, closed once the file is written.
                        Dim addMicReaders As New List(Of WaveFileReader)

                        ' Aggiungi il mic principale
                        allMicProcSources.Add(micProcWithFx)
                        allMicDuckSources.Add(micMixProv)

                        If additionalTempMicPaths.Count > 0 Then
                            If logCb IsNot Nothing Then logCb.Invoke($"Mixaggio {additionalTempMicPaths.Count} microfoni aggiuntivi...")

                            For Each addMicPath In additionalTempMicPaths
                                If File.Exists(addMicPath) Then
                                    Try
                                        ' Crea due reader separati per processo e per duck
                                        Dim addMicReaderProc As New WaveFileReader(addMicPath)
                                        ' Two readers per extra mic, for the same reason as the
                                        ' main mic: one for the mix with FX, one for the ducking
                                        ' control.
                                        Dim addMicReaderDuck As New WaveFileReader(addMicPath)
                                        addMicReaders.AddRange({addMicReaderProc, addMicReaderDuck})

                                        ' Processo con FX
                                        Dim addMicProvProc As ISampleProvider = ToFloat48kStereoProvider(addMicReaderProc, micInputMode)
                                        Dim addMicProvDuck As ISampleProvider = ToFloat48kStereoProvider(addMicReaderDuck, micInputMode)

                                        ' Applica FX sulla versione processo
                                        Dim addMicProcWithFx As ISampleProvider = New MicFxWrapper(addMicProvProc, fx)

                                        ' Aggiungi alle liste
                                        allMicProcSources.Add(addMicProcWithFx)
                                        allMicDuckSources.Add(addMicProvDuck)

                                    Catch ex As Exception
                                        If logCb IsNot Nothing Then logCb.Invoke($"Warning: impossibile mixare {Path.GetFileName(addMicPath)}: {ex.Message}")
                                    End Try
                                End If
                            Next
                        End If

                        ' Crea micProcMix con tutte le sorgenti
                        Dim micProcMix As ISampleProvider
                        If allMicProcSources.Count = 1 Then
                            ' Caso singolo: no bisogno di mixing
                            micProcMix = allMicProcSources(0)
                        Else
                            ' With ReadFully False, the mic mix ends when every mic source has
                            ' ended.
                            micProcMix = New MixingSampleProvider(allMicProcSources) With {.ReadFully = False}
                        End If

                        ' 50% - Microfoni aggiuntivi gestiti
                        If progressCb IsNot Nothing Then progressCb(50)

                        ' --- Ducking REALE su BG: il controllo somma tutti i microfoni e il loop ---
                        allMicDuckSources.Add(loopProcProv)
                        Dim controlSource As ISampleProvider = Nothing
                        If allMicDuckSources.Count = 1 Then
                            controlSource = allMicDuckSources(0)
                        Else
                            ' With ReadFully True, the control never runs dry and returns zeros
                            ' after its inputs end. The BG length is therefore set by the
                            ' truncation inside BuildBackgroundProvider.
                            controlSource = New MixingSampleProvider(allMicDuckSources) With {.ReadFully = True}
                        End If

                        ' lenSamples è usato sia dal BuildBackgroundProvider che dal TruncatingSampleProvider finale
                        Dim bgProvWithDuck As ISampleProvider = BuildBackgroundProvider(controlSource, lenSamples)

                        ' --- MIX finale: mic+fx, loop, bg ---
                        Dim mixInputs As New List(Of ISampleProvider) From {micProcMix, loopProv}
                        If bgProvWithDuck IsNot Nothing Then
                            mixInputs.Add(bgProvWithDuck)
                            If logCb IsNot Nothing Then logCb.Invoke($"[Merged] Ducking attivo con {allMicProcSources.Count} microfono/i nel mix finale.")
                        End If

                        ' The mix ends when all inputs end. The BG input is already cut to
                        ' lenSamples when lenSamples is positive.
                        Dim mixer As New MixingSampleProvider(mixInputs) With {.ReadFully = False}

                        ' 70% - Audio principale PROCESSATO completato
                        If progressCb IsNot Nothing Then progressCb(70)

                        ' --- Fade master (IN/OUT) + Master FX ---
                        Dim final As ISampleProvider = New MasterFxWrapper(ApplyFadesIfAny(mixer, lenSamples), fx)

                        ' --- Taglia il risultato alla stessa lunghezza target del ducking
                        ' Usa la stessa lenSamples: blocco sforamenti dovuti a timing microscopici di mic additionali.
                        Dim finalTruncated As ISampleProvider = If(lenSamples > 0, New TruncatingSampleProvider(final, lenSamples), final)

                        ' 85% - Audio finale COMPLETATO (tagliato con ducking)
                        If progressCb IsNot Nothing Then progressCb(85)

                        ' --- Encode/scrivi ---
                        If fmt.Equals("WAV", StringComparison.OrdinalIgnoreCase) Then
                            ' WAV output is written directly as 16-bit. Every other format goes
                            ' through a temporary 16-bit WAV and FFmpeg.
                            WriteWav16(outFile, finalTruncated)
                        Else
                            Dim wv = ToWave16(finalTruncated)
                            EncodeToCompressed(wv, outFile, fmt, kbps, logCb)
                        End If
                        For Each r In addMicReaders
                            r.Dispose()
                        Next

                        ' 100% - Export unificato completato
                        If progressCb IsNot Nothing Then progressCb(100)
                        If logCb IsNot Nothing Then logCb.Invoke($"Export unito completato: {Path.GetFileName(outFile)}")
                    End Using
                End Using
            End Using
        End Using

        outputs.Add(outFile)

        ' Elimina i file temporanei di input dopo la scrittura finale (anche nel merged)
        SafeDeleteNoRetry(micPath)
        SafeDeleteNoRetry(loopPath)

        ' Elimina anche i file temporanei dei microfoni aggiuntivi
        For Each tmpPath In additionalTempMicPaths
            SafeDeleteNoRetry(tmpPath)
        Next

        Return outputs
    End Function


    ''' <summary>Ripara file WAV corrotto troncando header incompleto e aggiungendo header WAV corretto.</summary>
    Public Shared Function RepairCorruptedWavFile(corruptedPath As String, outputPath As String, Optional sampleRate As Integer = 48000, Optional channels As Integer = 2) As Boolean
        ' The output is always 32-bit IEEE float at sampleRate and channels (default 48000 Hz
        ' stereo). The bytes after the data start are copied unchanged.
        Try
            Logger.Info($"Tentativo riparazione WAV: {corruptedPath}", "Recovery")

            ' Leggi il file corrotto
            Dim rawData = File.ReadAllBytes(corruptedPath)

            ' Trova l'inizio dei dati audio (cerca l'"data" chunk o fallback a 44 bytes)
            Dim dataStart = FindPcmDataStart(rawData)
            ' No data start found means no output is written and False is returned.
            If dataStart < 0 Then
                Logger.Warning("Impossibile trovare dati PCM nel file corrotto", "Recovery")
                Return False
            End If

            ' Dimensione dei soli dati PCM (senza header corrotto)
            Dim pcmSize = rawData.Length - dataStart

            ' Scrivi il file corretto con NAudio
            Using writer = New WaveFileWriter(outputPath, WaveFormat.CreateIeeeFloatWaveFormat(sampleRate, channels))
                writer.Write(rawData, dataStart, pcmSize)
            End Using

            Logger.Info($"WAV riparato: {outputPath} ({pcmSize} bytes di dati PCM)", "Recovery")
            Return True

        Catch ex As Exception
            Logger.Error($"Errore riparazione WAV: {ex.Message}", "Recovery")
            Return False
        End Try
    End Function

    ''' <summary>Trova l'inizio dei dati PCM nel file WAV corrotto (cerca "data" chunk).</summary>
    Private Shared Function FindPcmDataStart(rawData As Byte()) As Integer
        ' Returns the byte after the first "data" tag plus its 4-byte size. With no tag, it
        ' returns 44 for files over 1024 bytes, else 0.
        Try
            ' Cerca il chunk "data" in un file WAV standard
            For i = 0 To rawData.Length - 8
                ' Cerca "data" ASCII (0x64 0x61 0x74 0x61)
                If rawData(i) = &H64 AndAlso rawData(i + 1) = &H61 AndAlso
                   rawData(i + 2) = &H74 AndAlso rawData(i + 3) = &H61 Then
                    ' "data" chunk trovato, i dati PCM iniziano 8 bytes dopo (chunk ID + size)
                    Return i + 8
                End If
            Next

            ' Fallback: salta l'header WAV standard di 44 bytes
            If rawData.Length > 1024 Then
                Return 44  ' Standard WAV header size
            End If

            Return 0  ' File troppo piccolo, inizia subito
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Builds the test's final file with the same chain as a merged export, always as 16-bit WAV.
    ''' </summary>
    Private Sub WriteMergedWavFromMemory(micBytes As Byte(), loopBytes As Byte(), targetPath As String, logCb As Action(Of String))
        Using msMicMix As New MemoryStream(micBytes, False)
            Using msMicProc As New MemoryStream(micBytes, False)
                Using msLoopMix As New MemoryStream(loopBytes, False)
                    Using msLoopProc As New MemoryStream(loopBytes, False)
                        Using readerMixMic As New WaveFileReader(msMicMix)
                            Using readerProcMic As New WaveFileReader(msMicProc)
                                Using readerMixLoop As New WaveFileReader(msLoopMix)
                                    Using readerProcLoop As New WaveFileReader(msLoopProc)
                                        Dim micMixProv As ISampleProvider = ToFloat48kStereoProvider(readerMixMic, micInputMode)
                                        Dim micProcProv As ISampleProvider = ToFloat48kStereoProvider(readerProcMic, micInputMode)
                                        Dim loopMixProv As ISampleProvider = ToFloat48kStereoProvider(readerMixLoop)
                                        Dim loopProcProv As ISampleProvider = ToFloat48kStereoProvider(readerProcLoop)
                                        EnsureFxConfigured48k2()
                                        Dim micProcWithFx As ISampleProvider = New MicFxWrapper(micProcProv, fx)
                                        Dim lenDur As TimeSpan = If(readerMixMic.TotalTime > readerMixLoop.TotalTime, readerMixMic.TotalTime, readerMixLoop.TotalTime)
                                        ' For example, a 10 s mic and an 8 s loop give 960000
                                        ' samples.
                                        Dim lenSamples As Long = CLng(lenDur.TotalSeconds * 48000.0 * 2.0)

                                        ' Crea un duck control unico che combina la traccia mic con la loop
                                        Dim finalControlForDucking As ISampleProvider = BuildFinalDuckingControl(micMixProv, loopMixProv)
                                        Dim bgProvWithDuck As ISampleProvider = BuildBackgroundProvider(finalControlForDucking, lenSamples)

                                        Dim mixInputs As New List(Of ISampleProvider) From {micProcWithFx, loopProcProv}
                                        If bgProvWithDuck IsNot Nothing Then mixInputs.Add(bgProvWithDuck)
                                        Dim mixer As New MixingSampleProvider(mixInputs)
                                        Dim final As ISampleProvider = New MasterFxWrapper(ApplyFadesIfAny(mixer, lenSamples), fx)
                                        WriteWav16(targetPath, final)
                                        Return
                                    End Using
                                End Using
                            End Using
                        End Using
                    End Using
                End Using
            End Using
        End Using
    End Sub

    ' ====== HELPERS EXPORT UNIFICATI ======
    ''' <summary>Costruisce il base name per i file in export: <c>{fileNamePattern}_{{mode}}</c></summary>
    Private Function BuildBaseName(modeToken As String) As String
        ' Every file in one session uses the same recordingStartTime, and each mode token marks
        ' MIX or SEP in the name.
        Try
            ' Utilizza FileNamingConfiguration per produrre il nome con timestamp/pattern
            Dim base = FileNamingConfiguration.GenerateFileName(True, recordingStartTime)
            ' Rimuove eventuale estensione applicata (generate non serve qui, ma saniamo)
            If base.Contains(".") Then base = IO.Path.GetFileNameWithoutExtension(base)
            ' Sostituisce il placeholder {mode}
            base = base.Replace("{mode}", modeToken)
            ' Sanitize
            For Each c In IO.Path.GetInvalidFileNameChars()
                ' Every character not allowed in file names becomes an underscore.
                base = base.Replace(c, "_"c)
            Next
            Return base
        Catch
            ' Fallback semplice se la generazione del pattern fallisce
            Dim pattern = My.Settings.FileNamePattern
            If String.IsNullOrWhiteSpace(pattern) Then pattern = "DORRALIX_rec_{yyyyMMdd_HHmmss}_{mode}"
            Dim stamp = recordingStartTime.ToString("yyyyMMdd_HHmmss")
            Dim baseName = pattern.Replace("{yyyyMMdd_HHmmss}", stamp).Replace("{mode}", modeToken)
            For Each c In IO.Path.GetInvalidFileNameChars()
                baseName = baseName.Replace(c, "_"c)
            Next
            Return baseName
        End Try
    End Function
    ''' <summary>
    ''' Tries suffixes (2) through (1000). The loop stops there and returns the last candidate
    ''' without a further existence check.
    ''' </summary>
    Private Function GetUniqueFilePath(originalPath As String) As String
        If Not File.Exists(originalPath) Then Return originalPath
        Dim folder = Path.GetDirectoryName(originalPath)
        Dim name = Path.GetFileNameWithoutExtension(originalPath)
        Dim ext = Path.GetExtension(originalPath)
        Dim i = 2
        Dim p As String
        Do
            p = Path.Combine(folder, $"{name} ({i}){ext}")
            i += 1
        Loop While File.Exists(p) AndAlso i <= 1000
        Return p
    End Function
    Private Function BuildSeparateFileName(baseName As String, suffix As String, extension As String) As String
        Return $"{baseName}_{suffix}{extension}"
    End Function
    Private Sub EncodeFromBytes(srcBytes As Byte(), outputFile As String, fmt As String, kbps As Integer, logCb As Action(Of String))
        If fmt.Equals("WAV", StringComparison.OrdinalIgnoreCase) Then
            ' WAV: scrivi i byte così come stanno
            File.WriteAllBytes(outputFile, srcBytes)
            Return
        End If

        ' Compressi: Media Foundation → FFmpeg pipeline identica alla Merged
        Using ms As New MemoryStream(srcBytes, writable:=False)
            Using r As New WaveFileReader(ms)
                Using mfr As New MediaFoundationResampler(r, New WaveFormat(48000, 16, 2))
                    mfr.ResamplerQuality = 60
                    EncodeToCompressed(mfr, outputFile, fmt, kbps, logCb)
                    Return
                End Using
            End Using
        End Using
    End Sub
    Private Sub EncodeToCompressed(pcmProvider As IWaveProvider, outputFile As String, fmt As String, kbps As Integer, logCb As Action(Of String))
        ' Scrive prima il PCM in un WAV temporaneo, poi lo codifica con FFmpeg.
        Dim tempWav As String = IO.Path.Combine(IO.Path.GetTempPath(), "dorralix_ffmpeg_" & Guid.NewGuid().ToString("N") & ".wav")
        ' The output folder is created first. Failure is ignored here and shows up later as an
        ' encoder error.
        Dim folder As String = IO.Path.GetDirectoryName(outputFile)
        If Not String.IsNullOrEmpty(folder) Then
            Try : IO.Directory.CreateDirectory(folder) : Catch : End Try
        End If

        Try
            ' CreateWaveFile reads until the provider returns 0, so every chain passed here must
            ' have an end.
            WaveFileWriter.CreateWaveFile(tempWav, pcmProvider)
            EncodeWithFFmpeg(tempWav, outputFile, fmt, kbps, logCb)
        Finally
            Try
                If IO.File.Exists(tempWav) Then IO.File.Delete(tempWav)
            Catch
            End Try
        End Try
    End Sub
    Private Function GetFFmpegExePath() As String
        Return FFmpegManager.GetFFmpegPath()
    End Function
    ''' <summary>Codifica un WAV temporaneo in un formato compresso usando FFmpeg.</summary>
    Private Sub EncodeWithFFmpeg(inputWav As String, outputFile As String, fmt As String, kbps As Integer, logCb As Action(Of String))
        ' The format is picked by prefix. Every output is 48 kHz stereo, and -y overwrites an
        ' existing file.
        Dim folder As String = IO.Path.GetDirectoryName(outputFile)
        If Not String.IsNullOrEmpty(folder) Then
            Try : IO.Directory.CreateDirectory(folder) : Catch : End Try
        End If

        Dim ff As String = GetFFmpegExePath()

        Dim f As String = If(fmt, "")
        f = f.Trim().ToUpperInvariant()

        Dim args As String
        If f.StartsWith("MP3") Then
            args = $"-y -loglevel error -i ""{inputWav}"" -c:a libmp3lame -b:a {kbps}k -ar 48000 -ac 2 ""{outputFile}"""
        ElseIf f.StartsWith("AAC") Then
            args = $"-y -loglevel error -i ""{inputWav}"" -c:a aac -b:a {kbps}k -ar 48000 -ac 2 -movflags +faststart ""{outputFile}"""
        ElseIf f.StartsWith("WMA") Then
            args = $"-y -loglevel error -i ""{inputWav}"" -c:a wmav2 -b:a {kbps}k -ar 48000 -ac 2 ""{outputFile}"""
        ElseIf f.StartsWith("FLAC") Then
            args = $"-y -loglevel error -i ""{inputWav}"" -c:a flac -compression_level 5 -ar 48000 -ac 2 ""{outputFile}"""
        ElseIf f.StartsWith("OPUS") Then
            ' Sotto i 6 kbps qualità degradata, sopra 512 kb/s inutile → clamp.
            Dim opusBit As Integer = Math.Max(6, Math.Min(512, kbps))
            ' Opus bitrate is clamped to 6..512 kbps. For example, 4 gives 6 and 640 gives 512.
            args = $"-y -loglevel error -i ""{inputWav}"" -c:a libopus -b:a {opusBit}k -vbr on -application audio -ar 48000 -ac 2 ""{outputFile}"""
        ElseIf f.StartsWith("AC3") Then
            ' AC-3 stereo 2.0
            args = $"-y -loglevel error -i ""{inputWav}"" -c:a ac3 -b:a {kbps}k -ar 48000 -ac 2 ""{outputFile}"""
        Else
            ' Any other format throws before FFmpeg is started.
            Throw New NotSupportedException("Formato non supportato con ffmpeg: " & fmt)
        End If

        Dim psi As New ProcessStartInfo(ff, args)
        psi.UseShellExecute = False
        psi.CreateNoWindow = True
        psi.RedirectStandardError = True
        psi.RedirectStandardOutput = True

        Using p = Process.Start(psi)
            Dim err = p.StandardError.ReadToEnd()
            Dim o = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            If Not String.IsNullOrWhiteSpace(o) AndAlso logCb IsNot Nothing Then logCb.Invoke(o.Trim())
            If Not String.IsNullOrWhiteSpace(err) AndAlso logCb IsNot Nothing Then logCb.Invoke(err.Trim())
            ' A non-zero exit throws after the encoder's output has been logged.
            If p.ExitCode <> 0 Then Throw New FFmpegException("FFmpeg encoding fallito", ff, p.ExitCode)
        End Using

        ' An empty or missing output throws even if FFmpeg reported success.
        If Not File.Exists(outputFile) Then
            Throw New IOException("FFmpeg non ha creato il file di output.")
        End If
        Dim len = 0L
        Try : len = New FileInfo(outputFile).Length : Catch : End Try
        If len <= 0 Then Throw New IOException("File di output vuoto.")

    End Sub
    Private Function GetExt(fmt As String) As String
        ' A blank or unknown format gives ".dat". Only an exact "WAV" gives ".wav".
        If String.IsNullOrWhiteSpace(fmt) Then Return ".dat"
        Dim f = fmt.Trim().ToUpperInvariant()
        If f = "WAV" Then Return ".wav"
        If f.StartsWith("MP3") Then Return ".mp3"
        If f.StartsWith("AAC") Then Return ".m4a"
        If f.StartsWith("WMA") Then Return ".wma"
        If f.StartsWith("FLAC") Then Return ".flac"
        If f.StartsWith("OPUS") Then Return ".opus"
        If f.StartsWith("AC3") Then Return ".ac3"
        Return ".dat"
    End Function

    ' Preview/export input: convert multi-channel input to 48kHz stereo float32
    Private Function ToFloat48kStereoProvider(p As IWaveProvider, Optional inputMode As String = Nothing) As ISampleProvider


        ' Nothing or an empty string falls back to the MicInputMode setting, and then to stereo.
        If String.IsNullOrEmpty(inputMode) Then
            Try
                inputMode = My.Settings.MicInputMode
                If String.IsNullOrWhiteSpace(inputMode) Then inputMode = "Stereo"
            Catch
                inputMode = "Stereo"
            End Try
        End If

        Dim targetFmt As WaveFormat = WaveFormat.CreateIeeeFloatWaveFormat(48000, 2)

        Dim res As New MediaFoundationResampler(p, targetFmt)
        ' 60 is the top of the 1..60 quality range of the Media Foundation resampler.
        res.ResamplerQuality = 60

        Dim sp As ISampleProvider = New WaveToSampleProvider(res)
        Return If(String.Equals(inputMode, "Mono", StringComparison.OrdinalIgnoreCase),
                   New MonoToStereoSampleProvider(sp),
                    sp)

    End Function

    Private Function ToFloat48kStereoProvider(ws As WaveStream, Optional inputMode As String = Nothing) As ISampleProvider

        If String.IsNullOrEmpty(inputMode) Then
            Try
                inputMode = My.Settings.MicInputMode
                If String.IsNullOrWhiteSpace(inputMode) Then inputMode = "Stereo"
            Catch
                inputMode = "Stereo"
            End Try
        End If


        Dim targetFmt As WaveFormat = WaveFormat.CreateIeeeFloatWaveFormat(48000, 2)
        Dim res As New MediaFoundationResampler(ws, targetFmt)
        res.ResamplerQuality = 60
        Dim sp As ISampleProvider = New WaveToSampleProvider(res)
        Return If(String.Equals(inputMode, "Mono", StringComparison.OrdinalIgnoreCase),
                  New MonoToStereoSampleProvider(sp),
                  sp)
    End Function

    ' Scrittura finale: da 32f→16i, nativo del tuo progetto
    Private Function ToWave16(p As ISampleProvider) As IWaveProvider
        ' SampleToWaveProvider16: 32f → 16-bit PCM
        Return New SampleToWaveProvider16(p)
    End Function

    Private Sub WriteWav16(filePath As String, p As ISampleProvider)
        ' Reads the provider until it ends and writes 16-bit PCM.
        WaveFileWriter.CreateWaveFile16(filePath, p) ' copia PCM16 nativa
    End Sub

    Private Sub EnsureFxConfigured48k2()
        ' fx is created once and reused. It is set to 48 kHz stereo and reloaded from Settings
        ' before every export, so the current FX settings always apply.
        If fx Is Nothing Then fx = New AudioFx.FxManager()
        fx.Configure(48000, 2, 48000, 2)
        fx.RefreshFromSettings()
    End Sub

    ''' <summary>
    ''' Costruisce un provider per il background file, sempre a 48k float stereo, applicando:
    ''' - Offset e ripetizione (My.Settings)
    ''' - Volume BG (RecBgGainPercent)
    ''' - Ducking dinamico esterno (controlSource) - opzionale
    ''' - Tronca alla lunghezza passata (totalSamples)
    ''' 
    ''' ControlSource rappresenta il provider usato per il ducking dinamico (tipicamente la voce mixed).
    ''' Se ControlSource è Nothing, il ducking viene saltato e il BG suona a piena potenza.
    ''' </summary>
    Private Function BuildBackgroundProvider(control48k As ISampleProvider, totalSamples As Long) As ISampleProvider
        ' No BG path, or a missing file, returns Nothing. Callers then mix without a BG.
        Dim bgPath = My.Settings.BgFilePath
        If String.IsNullOrWhiteSpace(bgPath) OrElse Not File.Exists(bgPath) Then
            Return Nothing ' nessun BG impostato o file mancante
        End If

        ' The BG volume is capped at 100%, giving a linear 0..1.
        Dim bgVol As Single = Math.Max(0.0F, Math.Min(1.0F, My.Settings.RecBgGainPercent / 100.0F))
        Dim [loop] As Boolean = My.Settings.BgLoop
        Dim offsetMs As Integer = Math.Max(0, My.Settings.BgOffsetMs)
        Dim bgFormat As WaveFormat = WaveFormat.CreateIeeeFloatWaveFormat(48000, 2)

        ' Factory locale: (ri)apre e ricampiona da zero
        Dim makeBgProvider = Function() As ISampleProvider
                                 Dim reader = New MediaFoundationReader(bgPath)
                                 Dim res = New MediaFoundationResampler(reader, bgFormat)
                                 res.ResamplerQuality = 60

                                 Return New WaveToSampleProvider(res)

                             End Function
        ' Crea il provider base usando il factory locale
        Dim baseProv As ISampleProvider = makeBgProvider.Invoke()

        Dim shiftedProv As ISampleProvider = If(offsetMs > 0, New BgOffsetProvider(baseProv, offsetMs), baseProv)

        ' Ripetizione se BG_LOOP attivo
        Dim loopedOrOneShot As ISampleProvider

        ' In loop mode the factory reopens the file for each pass and applies the offset again.
        If [loop] Then
            ' Fornisci il factory BG direttamente al LoopingSampleProvider
            loopedOrOneShot = New LoopingSampleProvider(
                Function()
                    Dim prov As ISampleProvider = makeBgProvider.Invoke()
                    If offsetMs > 0 Then prov = New BgOffsetProvider(prov, offsetMs)
                    Return prov
                End Function,
                True)
        Else
            loopedOrOneShot = shiftedProv
        End If

        ' Volume del BG
        Dim vol As New VolumeSampleProvider(loopedOrOneShot) With {.Volume = bgVol}

        ' DUCKING: collega il duck al source prima del ducking. Se control è Nothing, salta il ducking.
        Dim duck As ISampleProvider = vol
        ' Ducking needs both the setting and a control source. A Nothing control, for example when
        ' BuildFinalDuckingControl sees both sources muted, leaves the BG at its plain volume.
        If My.Settings.DuckingEnabled AndAlso control48k IsNot Nothing Then
            ' Duck il BG basandoti sul control source (che dovrebbe essere la voce dinamica)
            duck = New DuckingSampleProvider(control48k, vol, My.Settings.DuckingThresholdDb, My.Settings.DuckingAttenuationDb, My.Settings.DuckingAttackMs, My.Settings.DuckingReleaseMs)
        End If

        ' A totalSamples of 0 or less leaves the BG uncut, so its end depends only on the file and
        ' the loop setting.

        ' Taglia alla lunghezza finale
        Return If(totalSamples > 0, New TruncatingSampleProvider(duck, totalSamples), duck)
    End Function

    ''' <summary>
    ''' Calcola gli sample (48k stereo) che utilizzerà un WaveFileReader convertendo con ToFloat48kStereoProvider.
    ''' </summary>
    Private Function EstimateOutSamples48k2(reader As WaveFileReader) As Long
        ' A missing or invalid format returns 0, which leaves the later truncations off.
        Dim inFmt As WaveFormat = reader.WaveFormat
        If inFmt Is Nothing OrElse inFmt.BlockAlign <= 0 OrElse inFmt.SampleRate <= 0 OrElse inFmt.Channels <= 0 Then
            Return 0
        End If
        ' Uses the data length in bytes, not TotalTime. For example, 1764000 bytes of 44.1 kHz
        ' 16-bit stereo is 441000 frames, 10 s, or 960000 output samples.
        Dim frames As Long = reader.Length \ inFmt.BlockAlign    ' dati totali in lunghezza frame
        Dim inSampleRate As Double = inFmt.SampleRate
        Dim outDur As Double = frames / inSampleRate

        Dim outSamples As Long = CLng(outDur * 48000 * 2)
        If outSamples < 0 Then outSamples = 0
        Return outSamples
    End Function

    ''' <summary>
    ''' Aggiorna i volumi della preview in base ai Settings attuali.
    ''' </summary>
    Public Sub RefreshPreviewGainsFromSettings()
        ' Does nothing when the preview is off. Settings errors are swallowed so playback goes on.
        If Not previewActive Then Exit Sub

        Try
            Dim micPercent As Integer =
                If(My.Settings.PreviewUseRecGains,
                   My.Settings.RecMicGainPercent,
                   My.Settings.MonitorMicGainPercent)

            If previewMicVol IsNot Nothing Then
                previewMicVol.Volume = NormalizeVolumePercent(micPercent)
            End If

            If previewBgVol IsNot Nothing Then
                Dim bgPercent As Integer =
                    If(My.Settings.PreviewUseRecGains,
                       My.Settings.RecLoopGainPercent,
                       My.Settings.MonitorBgGainPercent)
                previewBgVol.Volume = NormalizeVolumePercent(bgPercent)
            End If

            If previewLoopVol IsNot Nothing Then
                If loopMuted Then
                    previewLoopVol.Volume = 0.0F
                Else
                    Dim loopPercent As Integer =
                     If(My.Settings.PreviewUseRecGains,
                        My.Settings.RecLoopGainPercent,
                        My.Settings.MonitorBgGainPercent)
                    previewLoopVol.Volume = NormalizeVolumePercent(loopPercent)
                End If
            End If


        Catch
            ' Ignora errori Settings in preview per non interrompere la riproduzione
        End Try
    End Sub


    ' =======================================================
    '  WRAPPER FX (MIC e MASTER)
    ' =======================================================

    ' -----------------------------
    ' MicFxWrapper
    Private Class MicFxWrapper
        Implements ISampleProvider
        Private ReadOnly _src As ISampleProvider
        Private ReadOnly _fx As AudioFx.FxManager
        Private _tmp As Single()
        Public Sub New(src As ISampleProvider, fx As AudioFx.FxManager)
            _src = src : _fx = fx
        End Sub
        Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
            Get
                Return _src.WaveFormat
            End Get
        End Property
        ''' <summary>
        ''' Reads into the caller's buffer at offset, then copies to a buffer starting at 0 for
        ''' ProcessMic and back again. With no FX set, audio passes through.
        ''' </summary>
        Public Function Read(ByVal buffer() As Single, ByVal offset As Integer, ByVal count As Integer) As Integer Implements ISampleProvider.Read
            Dim n = _src.Read(buffer, offset, count) : If n <= 0 OrElse _fx Is Nothing Then Return n
            Dim ch = WaveFormat.Channels : Dim frames = n \ ch
            If _tmp Is Nothing OrElse _tmp.Length < n Then ReDim _tmp(n - 1)
            Array.Copy(buffer, offset, _tmp, 0, n)
            _fx.ProcessMic(_tmp, frames, ch)
            Array.Copy(_tmp, 0, buffer, offset, n) : Return n
        End Function
    End Class
    ''' <summary>
    ''' The same pattern as MicFxWrapper, but it applies ProcessMaster to the full mix.
    ''' </summary>
    Private Class MasterFxWrapper
        Implements ISampleProvider
        Private ReadOnly _src As ISampleProvider
        Private ReadOnly _fx As AudioFx.FxManager
        Private _tmp As Single()
        Public Sub New(src As ISampleProvider, fx As AudioFx.FxManager)
            _src = src : _fx = fx
        End Sub
        Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
            Get
                Return _src.WaveFormat
            End Get
        End Property
        Public Function Read(buffer() As Single, offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
            Dim n = _src.Read(buffer, offset, count)
            If n <= 0 Then Return n
            If _fx Is Nothing Then Return n
            Dim ch = WaveFormat.Channels
            Dim frames = n \ ch
            If _tmp Is Nothing OrElse _tmp.Length < n Then ReDim _tmp(n - 1)
            Array.Copy(buffer, offset, _tmp, 0, n)
            _fx.ProcessMaster(_tmp, frames, ch)
            Array.Copy(_tmp, 0, buffer, offset, n)
            Return n
        End Function
    End Class

    ''' <summary>
    ''' Helper comune: costruisce il provider di controllo per il ducking basandosi su MIC e LOOP.
    ''' Separato dal loop, dal BG per evitare errori di ordinamento.
    ''' Gestisce il caso in cui lo stato MUTE cambi dinamicamente (per es., in preview).
    ''' Ritorna Nothing se entrambi i mute sono attivi.
    ''' </summary>
    Private Function BuildDuckingControlProvider(micCtrl As ISampleProvider, hasLoopBuffer As Boolean) As ISampleProvider
        ' Adds the loop only when a loop buffer exists and the loop is not muted. Returns Nothing
        ' when nothing is left to drive ducking.
        Dim sources As New List(Of ISampleProvider)

        ' Aggiungi MIC alla somma SOLO se non mutato
        If Not micMuted AndAlso micCtrl IsNot Nothing Then
            sources.Add(micCtrl)
        End If

        ' Aggiungi LOOP alla somma SOLO se non mutato
        If hasLoopBuffer AndAlso Not loopMuted AndAlso previewLoopBuf IsNot Nothing Then
            Dim loopProv As ISampleProvider = ToFloat48kStereoProvider(previewLoopBuf)
            sources.Add(loopProv)
        End If

        ' Se nessuno, nessun ducking
        If sources.Count = 0 Then Return Nothing

        ' Se uno, usalo direttamente; se due, mixali
        Return If(sources.Count = 1,
                  sources(0),
                  New MixingSampleProvider(sources) With {.ReadFully = True})
    End Function

    ''' <summary>
    ''' Costruisce il provider di controllo finale per il BG ducking nella registrazione.
    ''' Somma sia il microfono che il loop per garantire ducking in caso di solo loop (senza mic attivo).
    ''' Gestisce i mute: se entrambi sono mutati, ritorna Nothing.
    ''' </summary>
    Private Function BuildFinalDuckingControl(micCtrl As ISampleProvider, loopCtrl As ISampleProvider) As ISampleProvider
        ' Mute flags are read when the chain is built, not per sample. Export uses the mute state
        ' in effect when export starts.
        Dim sources As New List(Of ISampleProvider)

        ' Aggiungi il mic solo se non è mutato
        If Not micMuted AndAlso micCtrl IsNot Nothing Then
            sources.Add(micCtrl)
        End If

        ' Aggiungi il loop solo se non è mutato
        If Not loopMuted AndAlso loopCtrl IsNot Nothing Then
            sources.Add(loopCtrl)
        End If

        ' Se non ci sono sorgenti, ritorna Nothing
        If sources.Count = 0 Then
            Return Nothing
        End If

        ' Se c'è una sola sorgente, usala direttamente
        If sources.Count = 1 Then
            Return sources(0)
        End If

        ' Se ci sono più sorgenti, crea un mixer
        Return New MixingSampleProvider(sources) With {.ReadFully = True}
    End Function
End Class
