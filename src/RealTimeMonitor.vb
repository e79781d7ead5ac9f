Imports NAudio.Wave
Imports NAudio.CoreAudioApi
Imports NAudio.Wave.SampleProviders
Imports NAudio.MediaFoundation
Imports MiriLor.AudioFx
Imports System.IO
Imports System.Threading

''' <summary>
''' RealTimeMonitor: motore audio per il monitoraggio in tempo reale
''' Build mic->preview->render
''' </summary>
Public Class RealTimeMonitor
    ' Stato/IDs driver audio
    Private fx As FxManager = Nothing
    Private micCapture As WasapiCapture
    Private micBuffer As BufferedWaveProvider
    Private micFloat As ISampleProvider
    Private micFx As ISampleProvider

    ' Multi-mic additional captures
    Private additionalMicCaptures As New List(Of WasapiCapture)()
    Private additionalMicBuffers As New List(Of BufferedWaveProvider)()
    Private additionalMicFloats As New List(Of ISampleProvider)()
    Private additionalMicFx As New List(Of ISampleProvider)()
    Private additionalMicVolumes As New List(Of VolumeSampleProvider)()
    Private additionalMicConfigs As New List(Of AdditionalMicConfig)()
    Private multiMicConfig As MultiMicConfiguration

    ' LIVE VU callback per alimentare la UI
    Private levelCallback As Action(Of Single?, Single?) = Nothing
    Private levelTimer As Threading.Timer
    Private lastMicLevel As Single = -90.0F
    Private lastLoopLevel As Single = -90.0F
    ' Copie per il VU: il meter legge da qui, non dai buffer della preview
    Private micLevelBuffer As BufferedWaveProvider
    Private loopLevelBuffer As BufferedWaveProvider

    Private micDuckingBuffer As BufferedWaveProvider
    Private micDuckingFloat As ISampleProvider

    Public micVolume As VolumeSampleProvider

    ' Loopback
    Private loopCapture As WasapiLoopbackCapture
    Private loopBuffer As BufferedWaveProvider
    Private loopFloat As ISampleProvider
    Private loopDuckingBuffer As BufferedWaveProvider
    Private loopDuckingFloat As ISampleProvider
    Public loopVolume As VolumeSampleProvider

    ' Toggleable loopback from Monitor (runtime only, no persistence)
    Private _includeLoopback As Boolean = False

    ' Background
    Private bgReader As MediaFoundationReader
    Private bgResampler As MediaFoundationResampler
    Private bgFloat As ISampleProvider
    Public bgVolume As VolumeSampleProvider
    Private bgSwitchProvider As BackgroundSwitchProvider

    ' Background loading
    Private bgLoadingTask As Threading.Tasks.Task = Nothing
    Private bgFilePath As String = Nothing

    ' Event handlers per FX live refresh
    Private fxSettingsHandler As FxLiveBus.FxSettingsChangedEventHandler
    Private previewGainsHandler As FxLiveBus.PreviewGainsChangedEventHandler
    Private subscribedFxBus As Boolean = False  ' Flag per gestire subscribe

    ' Mix & Out
    Private mixer As MixingSampleProvider
    Private masterFx As ISampleProvider
    Public masterVolume As VolumeSampleProvider
    Private outDevice As WasapiOut

    ' Anti-duplicazione
    Private _isActive As Boolean = False
    Private _micInputMode As String = "Stereo"

    ''' <summary>
    ''' Hook del sistema FX live-refresh tramite FxLiveBus
    ''' </summary>
    Private Sub HookFxBus(Optional logCb As Action(Of String) = Nothing)
        ' The guard stops repeated starts from subscribing twice. The handlers are kept so
        ' RemoveHandler can detach the same delegate instances.
        If subscribedFxBus Then Return
        ' Firma combaciante: SettingsChanged() e PreviewGainsChanged()
        fxSettingsHandler = Sub()
                                Try
                                    If fx IsNot Nothing Then
                                        fx.RefreshFromSettings()
                                        If logCb IsNot Nothing Then logCb("RealTimeMonitor: FX live-refresh applicato.")
                                    End If
                                Catch ex As Exception
                                    If logCb IsNot Nothing Then logCb("RealTimeMonitor: errore in RefreshFromSettings -> " & ex.Message)
                                End Try
                            End Sub

        previewGainsHandler = Sub()
                                  Try
                                      RefreshGainsFromSettings()
                                      If logCb IsNot Nothing Then logCb("RealTimeMonitor: gains live-refresh applicato.")
                                  Catch ex As Exception
                                      If logCb IsNot Nothing Then logCb("RealTimeMonitor: errore in RefreshGainsFromSettings -> " & ex.Message)
                                  End Try
                              End Sub

        AddHandler FxLiveBus.FxSettingsChanged, fxSettingsHandler
        AddHandler FxLiveBus.PreviewGainsChanged, previewGainsHandler
        subscribedFxBus = True
    End Sub

    ''' <summary>
    ''' Unhook del sistema FX live-refresh 
    ''' </summary>
    Private Sub UnhookFxBus()
        If Not subscribedFxBus Then Return
        Try
            If fxSettingsHandler IsNot Nothing Then
                RemoveHandler FxLiveBus.FxSettingsChanged, fxSettingsHandler
                fxSettingsHandler = Nothing
            End If
            If previewGainsHandler IsNot Nothing Then
                RemoveHandler FxLiveBus.PreviewGainsChanged, previewGainsHandler
                previewGainsHandler = Nothing
            End If
        Catch ex As Exception
        End Try
        subscribedFxBus = False
    End Sub

    ''' <summary>
    ''' Public property per stato attivo
    ''' </summary>
    Public ReadOnly Property IsActive As Boolean
        Get
            Return _isActive
        End Get
    End Property

    ''' <summary>
    ''' Public property per stato background loading
    ''' </summary>
    Public ReadOnly Property IsBgLoading As Boolean
        Get
            ' True only while a load task exists and has not completed.
            Return bgLoadingTask IsNot Nothing AndAlso Not bgLoadingTask.IsCompleted
        End Get
    End Property

    ''' <summary>
    ''' Avvia monitoring senza interruzioni
    ''' </summary>
    Public Sub StartMonitor(micDevice As MMDevice, renderDevice As MMDevice, Optional bgFilePath As String = Nothing,
                           Optional latencyMs As Integer = 20, Optional multiMicConfiguration As MultiMicConfiguration = Nothing)
        ' ANTI-DUPLICAZIONE: ferma stream precedente se attivo
        If _isActive Then
            ' Restarting tears down the previous chain first, so captures and bus subscriptions
            ' are not duplicated.
            StopMonitor()
        End If

        Try
            ' Media Foundation must be started before MediaFoundationReader or the resampler is
            ' created. A failure here is ignored and shows up later as a failed background load.
            MediaFoundationApi.Startup()
        Catch
        End Try

        Try
            ' The input mode is read once per start; a change takes effect on the next
            ' StartMonitor.
            _micInputMode = My.Settings.MicInputMode
            If String.IsNullOrWhiteSpace(_micInputMode) Then _micInputMode = "Stereo"
        Catch
            _micInputMode = "Stereo"
        End Try

        ' Store multi-mic configuration
        Me.multiMicConfig = multiMicConfiguration

        ' 1) Setup FX
        SetupFxManager()

        ' 2) Hook live-refresh subito
        HookFxBus(Nothing)

        ' 3) Catena mic
        SetupMicrophoneChain(micDevice)

        ' 3b) Setup additional microphones if enabled
        If multiMicConfig IsNot Nothing AndAlso multiMicConfig.IsEnabled Then
            ' All input chains must exist before SetupStableMixer, which builds its input list
            ' only once. FX is set up first because each mic wrapper keeps the FxManager reference
            ' it is given.
            SetupAdditionalMicrophones()
        End If

        ' 4) Loopback senza FX
        SetupLoopbackChain()

        ' 5) Mixer
        SetupStableMixer()

        ' 6) Output sul device impostato dall'utente
        SetupOutput(renderDevice, latencyMs)


        ' 7) Start
        StartAudioChain()
        ' Set before loading the background because ActivateBackgroundInMixer returns at once
        ' while the monitor is inactive. If starting the main mic or the output throws, the
        ' chain is released and the exception leaves StartMonitor before this line, so the
        ' monitor stays inactive.
        _isActive = True

        ' 8) Carica background
        If Not String.IsNullOrEmpty(bgFilePath) AndAlso IO.File.Exists(bgFilePath) Then
            Me.bgFilePath = bgFilePath
            LoadBackground()
        Else
            ' Nessun BG all'avvio → niente auto-mute del mic
            Me.bgFilePath = Nothing
            SetMicMute(False)
        End If

        ' Applica auto-mute del mic in base al background
        ApplyInitialMicMuteLogic()
    End Sub

    ''' <summary>
    ''' Initial microphone mute logic - mute mic when a background is loaded and auto-mute is enabled
    ''' </summary>
    Private Sub ApplyInitialMicMuteLogic()
        Try
            If micVolume Is Nothing Then Return

            If Not String.IsNullOrWhiteSpace(bgFilePath) AndAlso IO.File.Exists(bgFilePath) Then
                Dim autoMute As Boolean = True
                Try
                    autoMute = My.Settings.AutoMuteMicWithBackground
                Catch
                    autoMute = True
                End Try
                SetMicMute(autoMute)
            Else
                SetMicMute(False)
            End If
        Catch ex As Exception
            ' Graceful fail per stabilità
        End Try
    End Sub

    ''' <summary>
    ''' Stop monitor pulito
    ''' </summary>
    Public Sub StopMonitor()
        If Not _isActive Then Return

        ' Unhooking first stops settings changes from reaching providers during teardown.
        ' DisposeAllComponents unhooks again, and the flag makes that second call a no-op.
        UnhookFxBus()

        Try
            If bgLoadingTask IsNot Nothing Then bgLoadingTask.Wait(1000)
        Catch
        End Try

        Try
            If micCapture IsNot Nothing Then micCapture.StopRecording()
        Catch
        End Try

        ' Stop additional microphone captures
        For Each addMicCapture In additionalMicCaptures
            Try
                If addMicCapture IsNot Nothing Then addMicCapture.StopRecording()
            Catch
            End Try
        Next

        Try
            If loopCapture IsNot Nothing Then loopCapture.StopRecording()
        Catch
        End Try

        Try
            If outDevice IsNot Nothing Then outDevice.Stop()
        Catch
        End Try

        ' Ferma timer VU prima del dispose
        Try
            If levelTimer IsNot Nothing Then
                levelTimer.Dispose()
                levelTimer = Nothing
            End If
        Catch
        End Try

        DisposeAllComponents()
        _isActive = False
    End Sub

    ' GAIN CONTROLS LIVE DURANTE MONITORAGGIO
    Public Sub SetMicVolumePercent(percent As Single)
        If micVolume Is Nothing Then Return
        ' Gain is clamped to 0–2 linear: 50 % gives 0.5, and 300 % is held at 2.0 (about +6 dB).
        Dim linear = Math.Max(0.0F, Math.Min(2.0F, percent / 100.0F))
        micVolume.Volume = linear
    End Sub


    Public Sub SetLoopVolumePercent(percent As Single)
        If loopVolume Is Nothing Then Return
        Dim linear = Math.Max(0.0F, Math.Min(2.0F, percent / 100.0F))
        loopVolume.Volume = linear
    End Sub


    Public Sub SetBgVolumePercent(percent As Single)
        If bgVolume Is Nothing Then Return
        Dim linear = Math.Max(0.0F, Math.Min(2.0F, percent / 100.0F))
        bgVolume.Volume = linear
    End Sub

    ''' <summary>
    ''' Sets master volume percent for live gain updates
    ''' </summary>
    Public Sub SetMasterVolumePercent(percent As Single)
        If masterVolume Is Nothing Then Return
        Dim linear = Math.Max(0.0F, Math.Min(2.0F, percent / 100.0F))
        masterVolume.Volume = linear
    End Sub

    ''' <summary>
    ''' Mic mute temporaneo SENZA PERSISTENZA (per keyboard shortcut)
    ''' </summary>
    Public Sub SetMicMute(muted As Boolean)
        If micVolume IsNot Nothing Then
            ' Unmuting restores the saved RecMicGainPercent, not the level in use before muting.
            ' The setting itself is never written here.
            SetMicVolumePercent(If(muted, 0, My.Settings.RecMicGainPercent))
        End If
    End Sub

    Public Sub SetLoopMute(muted As Boolean)
        SetLoopVolumePercent(If(muted, 0, My.Settings.RecLoopGainPercent))
    End Sub

    Public Sub SetBgMute(muted As Boolean)
        SetBgVolumePercent(If(muted, 0, My.Settings.RecBgGainPercent))
    End Sub

    ''' <summary>
    ''' Updates additional microphone parameters in real-time
    ''' </summary>
    Public Sub UpdateAdditionalMic(deviceId As String, gainPercent As Integer, latencyMs As Integer, isMuted As Boolean)
        Try
            If Not _isActive Then Return

            ' Find the microphone configuration by device ID
            Dim micIndex As Integer = -1
            ' Takes the first config with this device ID. Does nothing while monitoring is off or
            ' when the device was never opened.
            For i As Integer = 0 To additionalMicConfigs.Count - 1
                If additionalMicConfigs(i).DeviceId = deviceId Then
                    micIndex = i
                    Exit For
                End If
            Next

            ' Update gain if microphone found
            If micIndex >= 0 AndAlso micIndex < additionalMicVolumes.Count Then
                ' Update the configuration
                additionalMicConfigs(micIndex).GainPercent = gainPercent
                additionalMicConfigs(micIndex).LatencyCompensationMs = latencyMs
                additionalMicConfigs(micIndex).IsMuted = isMuted

                ' Update the volume
                Dim volumeProvider = additionalMicVolumes(micIndex)
                If volumeProvider IsNot Nothing Then
                    If isMuted Then
                        volumeProvider.Volume = 0.0F
                    Else
                        ' Example: 150 gives 1.5; the clamp keeps the value within 0–2.
                        Dim linearGain As Single = gainPercent / 100.0F
                        linearGain = Math.Max(0.0F, Math.Min(2.0F, linearGain))
                        volumeProvider.Volume = linearGain
                    End If
                End If
            End If

        Catch ex As Exception
            ' Graceful fail for stability
        End Try
    End Sub

    ''' <summary>
    ''' Public method to refresh gains from settings (for instant sliders)
    ''' </summary>
    Public Sub RefreshGainsFromSettings()
        ' Usa setter esistenti per aggiornare gains live
        SetMicVolumePercent(My.Settings.RecMicGainPercent)
        SetLoopVolumePercent(My.Settings.RecLoopGainPercent)
        SetBgVolumePercent(My.Settings.RecBgGainPercent)
    End Sub

    ''' <summary>
    ''' Public method to refresh FX from settings (for instant effects)
    ''' </summary>
    Public Sub RefreshFxFromSettings()
        Try
            fx?.RefreshFromSettings()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Setup callback per alimentare LIVE VU bar da RealTimeMonitor
    ''' </summary>
    Public Sub SetLevelCallback(callback As Action(Of Single?, Single?))
        levelCallback = callback ' Aggiorna sempre la callback, anche se null

        ' A timer is created only for the first non-null callback; later calls only replace the
        ' delegate. StopMonitor disposes the timer and clears the callback, so the callback must
        ' be set again after each restart.
        If callback IsNot Nothing AndAlso levelTimer Is Nothing Then
            ' Start timer se non già fatto
            levelTimer = New Threading.Timer(AddressOf UpdateLevels, Nothing, 100, 100)
        ElseIf callback Is Nothing AndAlso levelTimer IsNot Nothing Then
            ' Stop timer se callback pulita
            levelTimer.Dispose()
            levelTimer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Runs every 100 ms on a thread-pool timer thread, so the callback must marshal to the UI
    ''' itself. A channel whose buffer is absent or empty is reported as Nothing.
    ''' </summary>
    Private Sub UpdateLevels(state As Object)
        Try
            If Not _isActive OrElse levelCallback Is Nothing Then Return

            ' Canali principali: Mic + Loopback
            Dim micLevel As Single? = Nothing
            Dim loopLevel As Single? = Nothing

            ' Calcola livelli sui canali principali
            If micLevelBuffer IsNot Nothing AndAlso micLevelBuffer.BufferedBytes > 0 Then
                micLevel = CalculateRmsLevel(micLevelBuffer)
            End If
            If loopLevelBuffer IsNot Nothing AndAlso loopLevelBuffer.BufferedBytes > 0 Then
                loopLevel = CalculateRmsLevel(loopLevelBuffer)
            End If

            ' Invoca la callback direttamente dal thread del timer
            levelCallback?.Invoke(micLevel, loopLevel)

        Catch
            ' Graceful fail per stabilità
        End Try
    End Sub

    ''' <summary>
    ''' Calcola livello RMS da BufferedWaveProvider
    ''' </summary>
    Private Function CalculateRmsLevel(buffer As BufferedWaveProvider) As Single
        Try
            ' Looks at no more than 4096 bytes: 1024 float or 2048 16-bit samples. For 48 kHz
            ' stereo float that is about 10.7 ms.
            Dim availableBytes = Math.Min(buffer.BufferedBytes, 4096) ' Max 4KB sample per VU
            If availableBytes < 4 Then Return -90.0F

            Dim rawData(availableBytes - 1) As Byte
            Dim readBytes = buffer.Read(rawData, 0, availableBytes)

            If readBytes < 4 Then Return -90.0F

            Dim format = buffer.WaveFormat
            Dim sum As Double = 0.0
            Dim sampleCount As Integer = 0

            ' Only 32-bit float and 16-bit PCM are measured, with interleaved channels pooled
            ' together. Any other format leaves sampleCount at 0 and reports -90.
            If format.Encoding = WaveFormatEncoding.IeeeFloat Then
                ' Float IEEE: leggi direttamente come float 4-byte
                For i = 0 To readBytes - 4 Step 4
                    Dim sample As Single = BitConverter.ToSingle(rawData, i)
                    sum += sample * sample
                    sampleCount += 1
                Next
            ElseIf format.BitsPerSample = 16 Then
                ' 16-bit PCM: leggi come short e converte
                For i = 0 To readBytes - 2 Step 2
                    Dim sample As Short = BitConverter.ToInt16(rawData, i)
                    ' Dividing by 32768 maps -32768..32767 onto -1.0 to just under 1.0.
                    Dim normalizedSample As Single = sample / 32768.0F
                    sum += normalizedSample * normalizedSample
                    sampleCount += 1
                Next
            End If

            If sampleCount = 0 Then Return -90.0F ' Formato non supportato o nessun campione

            ' Calcola RMS e converti in dBFS
            Dim rms = Math.Sqrt(sum / sampleCount)
            ' Example: rms 0.1 gives -20 dBFS and 0.5 about -6. Values between 0.00001 and about
            ' 0.0000316 fall below -90 and are clamped to it.
            If rms < 0.00001 Then Return -90.0F ' Silence threshold

            ' Converte in dB (20*log10) per VU meter standard
            Dim decibels As Single = CSng(20.0 * Math.Log10(rms))
            ' Float input above full scale would give positive dB; the clamp holds the meter at 0.
            Return Math.Max(-90.0F, Math.Min(0.0F, decibels))

        Catch
            Return -90.0F ' Graceful fallback per thread-safety
        End Try
    End Function

    Private Sub SetupFxManager()
        ' An existing FxManager is reused across restarts, reconfigured and refreshed each time.
        If fx Is Nothing Then fx = New FxManager()
        fx.Configure(48000, 2, 48000, 2)
        fx.RefreshFromSettings()
    End Sub

    ''' <summary>
    ''' Builds two reads of the same mic: the preview path through FX and gain, and an unprocessed
    ''' copy for the ducking sidechain. Ducking therefore follows the raw mic level, whatever the
    ''' FX, gain or mute state.
    ''' </summary>
    Private Sub SetupMicrophoneChain(micDevice As MMDevice)
        ' Mic → FX → Volume → Mixer; copia separata per il ducking

        ' Capture diretta con buffer corto per ridurre la latenza
        micCapture = New WasapiCapture(micDevice, False, 20)

        ' Buffer con format nativo
        micBuffer = New BufferedWaveProvider(micCapture.WaveFormat) With {
            .DiscardOnBufferOverflow = False,
            .ReadFully = True,
            .BufferDuration = TimeSpan.FromMilliseconds(50)
        }

        ' Buffer dedicato al ducking con stesso formato nativo
        micDuckingBuffer = New BufferedWaveProvider(micCapture.WaveFormat) With {
            .DiscardOnBufferOverflow = False,
            .ReadFully = True,
            .BufferDuration = TimeSpan.FromMilliseconds(50)
        }

        ' Buffer del VU: tiene i 4 KB che il meter legge, il resto si scarta
        micLevelBuffer = New BufferedWaveProvider(micCapture.WaveFormat) With {.DiscardOnBufferOverflow = True, .BufferLength = 4096}

        AddHandler micCapture.DataAvailable, AddressOf OnMicrophoneDataAvailable

        ' Normalizza a 48k float stereo
        micFloat = NormalizeToFloat48kStereo(micBuffer, _micInputMode)
        ' Every mic chain, main and additional, shares the one FxManager, which is configured for
        ' 48 kHz stereo to match the normalized format.
        micFx = New FastMicFxWrapper(micFloat, fx)

        ' Mic per ducking → normalizzato
        micDuckingFloat = NormalizeToFloat48kStereo(micDuckingBuffer, _micInputMode)

        ' Volume su preview path
        micVolume = New VolumeSampleProvider(micFx)
        ' Example: 80 % gives 0.8; 250 % is clamped to 2.0 and negatives to 0.
        micVolume.Volume = Math.Max(0.0F, Math.Min(2.0F, My.Settings.RecMicGainPercent / 100.0F))
    End Sub

    Private Sub OnMicrophoneDataAvailable(sender As Object, args As WaveInEventArgs)
        ' With DiscardOnBufferOverflow False, AddSamples throws InvalidOperationException once a
        ' 50 ms buffer is full. The catch drops that block instead of failing the capture thread.
        ' If the first call throws, the ducking copy of that block is skipped too.
        Try
            ' Passa gli stessi dati al buffer normale, a quello del VU e a quello del ducking
            micBuffer.AddSamples(args.Buffer, 0, args.BytesRecorded)
            micLevelBuffer.AddSamples(args.Buffer, 0, args.BytesRecorded)
            ' The ducking sidechain gets its own copy of the same bytes. The preview path and the
            ' sidechain each pull from their own buffer, so neither takes samples away from the
            ' other.
            micDuckingBuffer.AddSamples(args.Buffer, 0, args.BytesRecorded)

        Catch ex As InvalidOperationException
            ' Ignora errori del buffer
        End Try
    End Sub

    ''' <summary>
    ''' Setup additional microphone chains for multi-microphone support
    ''' </summary>
    Private Sub SetupAdditionalMicrophones()
        Try
            Dim enabledMics = multiMicConfig.GetAdditionalMics()
            Dim deviceEnumerator As New MMDeviceEnumerator()

            For Each micConfig In enabledMics
                Try
                    If micConfig.IsEnabled Then
                        ' Find the actual audio device
                        Dim audioDevice As MMDevice = Nothing

                        ' Devices are matched by ID among active capture endpoints. Disabled
                        ' entries, IDs not found and mics that throw are skipped silently.
                        For Each device In deviceEnumerator.EnumerateAudioEndPoints(DataFlow.Capture, DeviceState.Active)
                            If device.ID = micConfig.DeviceId Then
                                audioDevice = device
                                Exit For
                            End If
                        Next

                        If audioDevice IsNot Nothing Then
                            ' Capture diretta con buffer corto
                            Dim addMicCapture = New WasapiCapture(audioDevice, False, 20)

                            ' Buffer con format nativo
                            Dim addMicBuffer = New BufferedWaveProvider(addMicCapture.WaveFormat) With {
                                .DiscardOnBufferOverflow = False,
                                .ReadFully = True,
                                .BufferDuration = TimeSpan.FromMilliseconds(50)
                            }

                            AddHandler addMicCapture.DataAvailable, Sub(s, a)
                                                                        Try
                                                                            addMicBuffer.AddSamples(a.Buffer, 0, a.BytesRecorded)
                                                                        Catch ex As InvalidOperationException
                                                                        End Try
                                                                    End Sub

                            ' Normalizza a 48k float stereo
                            Dim addMicFloat = NormalizeToFloat48kStereo(addMicBuffer, _micInputMode)

                            Dim addMicFxProvider As ISampleProvider = New FastMicFxWrapper(addMicFloat, fx)

                            ' Create volume provider
                            Dim addVolume As New VolumeSampleProvider(addMicFxProvider)
                            ' Muted mics start at 0; otherwise the config's own gain applies.
                            addVolume.Volume = If(micConfig.IsMuted, 0.0F, micConfig.GetLinearGain())

                            ' Store in collections
                            additionalMicCaptures.Add(addMicCapture)
                            ' The six lists are appended together, and only once a capture is
                            ' built, so one index refers to the same mic in all of them.
                            ' UpdateAdditionalMic relies on this.
                            additionalMicBuffers.Add(addMicBuffer)
                            additionalMicFloats.Add(addMicFloat)
                            additionalMicFx.Add(addMicFxProvider)
                            additionalMicVolumes.Add(addVolume)
                            additionalMicConfigs.Add(micConfig)
                        End If
                    End If
                Catch ex As Exception
                    ' Skip problematic microphones - no logging from RealTimeMonitor to avoid UI dependency
                End Try
            Next
        Catch ex As Exception
            ' Graceful fail for stability - no logging from RealTimeMonitor to avoid UI dependency
        End Try
    End Sub
    ''' <summary>
    ''' Loopback: use last used output device or the default device
    ''' </summary>
    Private Sub SetupLoopbackChain()
        Try
            ' Loopback solo se abilitato nelle impostazioni
            If Not My.Settings.EnableLoopbackInMonitor Then
                loopCapture = Nothing
                loopVolume = Nothing
                Return
            End If

            ' Loopback follows the saved LastOutId device, not the render device passed to
            ' StartMonitor. An empty ID or a failed lookup falls back to loopback of the default
            ' render endpoint.
            Dim lastOutId As String = ""
            Try
                lastOutId = My.Settings.LastOutId
            Catch
            End Try

            If Not String.IsNullOrEmpty(lastOutId) Then
                Dim deviceEnumerator As New MMDeviceEnumerator()
                Dim preferredDevice As MMDevice = Nothing

                Try
                    preferredDevice = deviceEnumerator.GetDevice(lastOutId)
                Catch
                End Try

                If preferredDevice IsNot Nothing Then
                    loopCapture = New WasapiLoopbackCapture(preferredDevice)
                Else
                    ' Fallback to default device
                    loopCapture = New WasapiLoopbackCapture()
                End If
            Else
                ' Use default device
                loopCapture = New WasapiLoopbackCapture()
            End If

            ' Holds 135 ms, against 50 ms for the mics. A block arriving while the buffer is full
            ' throws in AddSamples and is dropped.
            loopBuffer = New BufferedWaveProvider(loopCapture.WaveFormat) With {
                .DiscardOnBufferOverflow = False,
                .ReadFully = True,
                .BufferDuration = TimeSpan.FromMilliseconds(135)
            }
            ' Copia dedicata al ducking, come per il mic, e buffer del VU
            loopDuckingBuffer = New BufferedWaveProvider(loopCapture.WaveFormat) With {
                .DiscardOnBufferOverflow = False,
                .ReadFully = True,
                .BufferDuration = TimeSpan.FromMilliseconds(135)
            }
            loopLevelBuffer = New BufferedWaveProvider(loopCapture.WaveFormat) With {.DiscardOnBufferOverflow = True, .BufferLength = 4096}
            AddHandler loopCapture.DataAvailable, Sub(s, a)
                                                      Try
                                                          loopBuffer.AddSamples(a.Buffer, 0, a.BytesRecorded)
                                                          loopLevelBuffer.AddSamples(a.Buffer, 0, a.BytesRecorded)
                                                          loopDuckingBuffer.AddSamples(a.Buffer, 0, a.BytesRecorded)
                                                      Catch ex As InvalidOperationException
                                                      End Try
                                                  End Sub

            ' Loopback stereo, passa senza FX
            loopFloat = NormalizeToFloat48kStereo(loopBuffer, "Stereo")
            loopDuckingFloat = NormalizeToFloat48kStereo(loopDuckingBuffer, "Stereo")
            loopVolume = New VolumeSampleProvider(loopFloat)
            loopVolume.Volume = Math.Max(0.0F, Math.Min(2.0F, My.Settings.RecLoopGainPercent / 100.0F))
        Catch ex As Exception
            ' Graceful fail - no loopback
            loopCapture = Nothing
            loopVolume = Nothing
        End Try
    End Sub

    Private Sub SetupStableMixer()
        Dim mixInputs As New List(Of ISampleProvider)

        ' Mic
        If micVolume IsNot Nothing Then mixInputs.Add(micVolume)

        ' Mic aggiuntive (multimic)
        For Each addMicVolume In additionalMicVolumes
            If addMicVolume IsNot Nothing Then
                mixInputs.Add(addMicVolume)
            End If
        Next

        ' Loopback (senza FX)
        If loopVolume IsNot Nothing Then
            mixInputs.Add(loopVolume)
        End If

        ' Background con switch provider senza glitch
        Dim bgFormat = WaveFormat.CreateIeeeFloatWaveFormat(48000, 2)
        ' Added even with no background, so a background loaded later can be attached through
        ' SetBackgroundSource without rebuilding the mixer. It must use the same 48 kHz stereo
        ' float format as every other mixer input.
        bgSwitchProvider = New BackgroundSwitchProvider(bgFormat)
        mixInputs.Add(bgSwitchProvider) ' Sempre presente, silenzio se disattivato

        ' ReadFully keeps the mixer returning full, zero-padded buffers, so output keeps running
        ' when inputs have no data.
        mixer = New MixingSampleProvider(mixInputs) With {.ReadFully = True}

        ' Master FX (stereo) → Volume
        masterFx = New FastMasterFxWrapper(mixer, fx)

        masterVolume = New VolumeSampleProvider(masterFx)
        ' Master starts at unity on every start. Only SetMasterVolumePercent changes it;
        ' RefreshGainsFromSettings does not.
        masterVolume.Volume = 1.0F

    End Sub

    ''' <summary>
    ''' Runs on the calling thread, so StartMonitor returns only after the file is opened. On
    ''' failure all background fields are reset and no source is attached to the switch provider.
    ''' </summary>
    Private Sub LoadBackground()
        ' Carica il background e lo collega al mixer
        Try
            bgReader = New MediaFoundationReader(bgFilePath)
            Dim bgFormat = WaveFormat.CreateIeeeFloatWaveFormat(48000, 2)
            bgResampler = New MediaFoundationResampler(bgReader, bgFormat) With {.ResamplerQuality = 15}
            bgFloat = New WaveToSampleProvider(bgResampler)

            ' Applica offset se configurato
            Dim offMs As Integer = 0
            Try
                offMs = My.Settings.BgOffsetMs
            Catch
            End Try
            ' The offset applies only when it is positive; zero or a negative value plays from the
            ' start.
            If offMs > 0 Then bgFloat = New BgOffsetProvider(bgFloat, offMs)

            ' Looping: ogni giro riapre il file con lo stesso offset
            If My.Settings.BgLoop Then
                ' Each lap reopens the file with a fresh reader and resampler and reapplies the
                ' same offset captured in offMs.
                bgFloat = New LoopingSampleProvider(Function()
                                                        ' The finished lap's reader and resampler are closed; the last is closed at dispose.
                                                        bgResampler?.Dispose() : bgReader?.Dispose()
                                                        bgReader = New MediaFoundationReader(bgFilePath)
                                                        Dim targetFmt = WaveFormat.CreateIeeeFloatWaveFormat(48000, 2)
                                                        bgResampler = New MediaFoundationResampler(bgReader, targetFmt) With {.ResamplerQuality = 15}
                                                        Dim loopSource As ISampleProvider = New WaveToSampleProvider(bgResampler)
                                                        If offMs > 0 Then loopSource = New BgOffsetProvider(loopSource, offMs)
                                                        Return loopSource
                                                    End Function, True)
            End If

            bgVolume = New VolumeSampleProvider(bgFloat)
            ' The starting gain comes from RecBgGainPercent, as in SetBgMute and RefreshGainsFromSettings.
            bgVolume.Volume = Math.Max(0.0F, Math.Min(2.0F, My.Settings.RecBgGainPercent / 100.0F))

            ' Attiva il background nel mixer
            ActivateBackgroundInMixer()

            ' Applica muto mic dopo caricamento BG - sulla UI thread
            Try
                ' When a form exists, the mute is posted to the first open form's UI thread.
                ' StartMonitor also applies it directly afterwards.
                If Application.OpenForms.Count > 0 Then
                    Application.OpenForms(0).BeginInvoke(New Action(AddressOf ApplyInitialMicMuteLogic))
                Else
                    ApplyInitialMicMuteLogic()
                End If
            Catch
            End Try

        Catch ex As Exception
            'Graceful fail
            bgReader = Nothing
            bgResampler = Nothing
            bgFloat = Nothing
            bgVolume = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Costruisce il controllo sidechain per il ducking RT.
    ''' Se DuckingIncludeLoopback è True, somma Micro + Loopback.
    ''' Se False, si usa solo il micDuckingFloat.
    ''' </summary>
    Private Function BuildRtDuckingControl() As ISampleProvider
        Dim mixList As New List(Of ISampleProvider)
        If micDuckingFloat IsNot Nothing Then mixList.Add(micDuckingFloat)

        Dim includeLoop As Boolean = False
        ' A failed settings read includes loopback, unlike the False initialiser.
        Try : includeLoop = My.Settings.DuckingIncludeLoopback : Catch : includeLoop = True : End Try

        If includeLoop AndAlso loopDuckingFloat IsNot Nothing Then
            mixList.Add(loopDuckingFloat)
        End If

        If mixList.Count = 0 Then Return Nothing
        ' A single source is used directly; two sources are summed through a mixer.
        If mixList.Count = 1 Then Return mixList(0)
        Return New MixingSampleProvider(mixList) With {.ReadFully = True}
    End Function

    ''' <summary>
    ''' Attiva background usando BackgroundSwitchProvider senza glitch
    ''' Sidechain mix sceglie tra Micro-solo o Micro+Loopback
    ''' </summary>
    Private Sub ActivateBackgroundInMixer()
        ' Does nothing unless the monitor is active and both the background gain and the switch
        ' provider exist.
        If Not _isActive OrElse bgVolume Is Nothing OrElse bgSwitchProvider Is Nothing Then Return

        Try
            ' Determina se aggiungere ducking al background
            Dim useDucking As Boolean = False
            Try : useDucking = My.Settings.DuckingEnabled : Catch : useDucking = False : End Try

            If Not useDucking Then
                bgSwitchProvider.SetBackgroundSource(bgVolume)
                Exit Sub
            End If

            ' Parametri ducking da impostazioni persistenti
            Dim threshDb As Integer = -45
            Dim reduceDb As Integer = -12
            Dim attackMs As Integer = 20
            Dim releaseMs As Integer = 200
            Try : threshDb = My.Settings.DuckingThresholdDb : Catch : End Try
            Try : reduceDb = My.Settings.DuckingAttenuationDb : Catch : End Try
            Try : attackMs = My.Settings.DuckingAttackMs : Catch : End Try
            Try : releaseMs = My.Settings.DuckingReleaseMs : Catch : End Try

            ' Costruisce il sidechain (Micro + opzionalmente Loopback)
            Dim rtDucking As ISampleProvider = BuildRtDuckingControl()
            ' With no sidechain source the background plays unducked.
            If rtDucking Is Nothing Then
                ' Nessun sidechain disponibile, imposta background senza ducking
                bgSwitchProvider.SetBackgroundSource(bgVolume)
                Exit Sub
            End If

            ' Costruisce DuckingSampleProvider
            Dim ducked As ISampleProvider = New DuckingSampleProvider(rtDucking, bgVolume, threshDb, reduceDb, attackMs, releaseMs)

            ' Attiva background senza glitch con switch provider
            bgSwitchProvider.SetBackgroundSource(ducked)

        Catch ex As Exception
            ' Fallback su percorso senza ducking
            Try
                If bgSwitchProvider IsNot Nothing AndAlso bgVolume IsNot Nothing Then
                    bgSwitchProvider.SetBackgroundSource(bgVolume)
                End If
            Catch
            End Try
        End Try
    End Sub

    Private Sub SetupOutput(renderDev As MMDevice, latencyMs As Integer)
        ' The render buffer is clamped to 20–500 ms: 10 becomes 20 and 1000 becomes 500.
        Dim usedRenderBufferMs As Integer = Math.Max(20, Math.Min(500, latencyMs))
        outDevice = New WasapiOut(renderDev, AudioClientShareMode.Shared, True, usedRenderBufferMs)
        ' The mix becomes 16-bit PCM here. Samples past ±1.0 are clipped, which can happen once
        ' summed gains (each up to 2.0) exceed full scale.
        Dim p16 = New SampleToWaveProvider16(masterVolume)
        outDevice.Init(p16)
    End Sub

    Private Sub StartAudioChain()
        ' Avvia mic + loopback + output
        Try
            micCapture.StartRecording()
        Catch
            ' StopMonitor skips an inactive monitor: a failed start releases the chain here
            DisposeAllComponents()
            Throw
        End Try

        ' Start additional microphone captures
        For Each addMicCapture In additionalMicCaptures
            Try
                addMicCapture.StartRecording()
            Catch
                ' Skip problematic device
            End Try
        Next

        If loopCapture IsNot Nothing Then
            Try
                loopCapture.StartRecording()
            Catch
                ' Skip problematic device
            End Try
        End If

        Try
            outDevice.Play()
        Catch
            DisposeAllComponents()
            Throw
        End Try
    End Sub

    Private Sub DisposeAllComponents()

        ' Prima di cancellare, togli gli iscritti al bus
        UnhookFxBus()

        ' Ferma background loading
        Try
            If bgLoadingTask IsNot Nothing Then
                bgLoadingTask.Wait(500)
            End If
        Catch
        End Try
        bgLoadingTask = Nothing

        Try
            If micCapture IsNot Nothing Then micCapture.Dispose()
        Catch
        End Try
        micCapture = Nothing

        ' Dispose additional microphone captures
        For Each addMicCapture In additionalMicCaptures
            Try
                If addMicCapture IsNot Nothing Then addMicCapture.Dispose()
            Catch
            End Try
        Next
        ' The additional-mic lists are cleared together, so their indexes line up again on the
        ' next start.
        additionalMicCaptures.Clear()
        additionalMicBuffers.Clear()
        additionalMicFloats.Clear()
        additionalMicFx.Clear()
        additionalMicVolumes.Clear()
        additionalMicConfigs.Clear()

        Try
            If loopCapture IsNot Nothing Then loopCapture.Dispose()
        Catch
        End Try
        loopCapture = Nothing

        Try
            If outDevice IsNot Nothing Then outDevice.Dispose()
        Catch
        End Try
        outDevice = Nothing

        Try
            If bgResampler IsNot Nothing Then bgResampler.Dispose()
        Catch
        End Try
        bgResampler = Nothing

        Try
            If bgReader IsNot Nothing Then bgReader.Dispose()
        Catch
        End Try
        bgReader = Nothing


        ' Pulisci riferimenti (VOLUMES/float)
        micBuffer = Nothing : micFloat = Nothing : micFx = Nothing : micVolume = Nothing
        ' Pulisci buffers ducking
        micDuckingBuffer = Nothing : micDuckingFloat = Nothing
        loopDuckingBuffer = Nothing : loopDuckingFloat = Nothing
        micLevelBuffer = Nothing : loopLevelBuffer = Nothing
        loopBuffer = Nothing : loopFloat = Nothing : loopVolume = Nothing
        bgFloat = Nothing : bgVolume = Nothing
        bgSwitchProvider = Nothing
        mixer = Nothing : masterFx = Nothing : masterVolume = Nothing
        ' Pulisci livello callback
        levelCallback = Nothing
        ' Pulisci timer livello
        Try
            If levelTimer IsNot Nothing Then levelTimer.Dispose()
        Catch
        End Try
        levelTimer = Nothing
    End Sub


    ''' <summary>
    ''' Normalizza a 48k float stereo
    ''' </summary>
    Private Function NormalizeToFloat48kStereo(p As IWaveProvider, inputMode As String) As ISampleProvider
        ' Mode "Mono" (any case) averages two channels, then copies the result to both sides. Any
        ' other mode keeps stereo: mono input is duplicated, and wider devices keep only channels
        ' 0 and 1.
        Dim sp As ISampleProvider = New WaveToSampleProvider(p)
        Dim ch = sp.WaveFormat.Channels

        Dim mode = If(String.IsNullOrWhiteSpace(inputMode), "Stereo", inputMode.Trim())
        If String.Equals(mode, "Mono", StringComparison.OrdinalIgnoreCase) Then
            If ch > 1 Then
                sp = New StereoToMonoSampleProvider(sp) With {.LeftVolume = 0.5F, .RightVolume = 0.5F}
                ch = 1
            End If
            If ch = 1 Then
                sp = New NAudio.Wave.SampleProviders.MonoToStereoSampleProvider(sp)
                ch = 2
            End If
        Else
            If ch = 1 Then
                sp = New NAudio.Wave.SampleProviders.MonoToStereoSampleProvider(sp)
                ch = 2
            ElseIf ch > 2 Then
                Dim muxList = New List(Of ISampleProvider) From {sp}
                Dim mux = New MultiplexingSampleProvider(muxList, 2)
                mux.ConnectInputToOutput(0, 0)
                mux.ConnectInputToOutput(1, 1)
                sp = mux
                ch = 2
            End If
        End If

        ' Resampling comes last, after the layout is fixed at 2 channels. For example, a 44.1 kHz
        ' mic becomes 48 kHz here so that all mixer inputs share one format.
        If sp.WaveFormat.SampleRate <> 48000 Then
            sp = New WdlResamplingSampleProvider(sp, 48000)
        End If

        Return sp
    End Function

    '==== FX wrappers ====

    ''' <summary>
    ''' Wrapper FX per mic preFader senza delay - applica FX in-place
    ''' </summary>
    Friend Class FastMicFxWrapper
        Implements ISampleProvider

        Private ReadOnly _src As ISampleProvider
        Private ReadOnly _fx As FxManager
        Private _tmp As Single()

        Public Sub New(src As ISampleProvider, fx As FxManager)
            _src = src : _fx = fx
        End Sub

        Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
            Get
                Return _src.WaveFormat
            End Get
        End Property

        Public Function Read(buffer As Single(), offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
            Dim r = _src.Read(buffer, offset, count)
            ' A read of zero or less, or a missing FxManager, passes the source data through
            ' untouched.
            If r <= 0 OrElse _fx Is Nothing Then Return r

            Dim ch = WaveFormat.Channels
            ' Integer division: the FX sees only whole frames, and a trailing partial frame is
            ' copied back unchanged.
            Dim frames = r \ ch
            ' The scratch buffer only grows and is reused on every Read, so each wrapper instance
            ' must be read from one thread at a time.
            If _tmp Is Nothing OrElse _tmp.Length < r Then ReDim _tmp(r - 1)
            Array.Copy(buffer, offset, _tmp, 0, r)
            _fx.ProcessMic(_tmp, frames, ch)
            Array.Copy(_tmp, 0, buffer, offset, r)
            Return r
        End Function

    End Class

    ''' <summary>
    ''' Wrapper FX per master summing senza delay - applica FX in-place
    ''' </summary>
    Friend Class FastMasterFxWrapper
        Implements ISampleProvider

        Private ReadOnly _src As ISampleProvider
        Private ReadOnly _fx As FxManager
        Private _tmp As Single()

        Public Sub New(src As ISampleProvider, fx As FxManager)
            _src = src : _fx = fx
        End Sub

        Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
            Get
                Return _src.WaveFormat
            End Get
        End Property

        Public Function Read(buffer As Single(), offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
            Dim r = _src.Read(buffer, offset, count)
            If r <= 0 OrElse _fx Is Nothing Then Return r

            Dim ch = WaveFormat.Channels
            ' Same in-place pattern as the mic wrapper, applied to the summed stereo mix before
            ' master gain.
            Dim frames = r \ ch
            If _tmp Is Nothing OrElse _tmp.Length < r Then ReDim _tmp(r - 1)
            Array.Copy(buffer, offset, _tmp, 0, r)
            _fx.ProcessMaster(_tmp, frames, ch)
            Array.Copy(_tmp, 0, buffer, offset, r)
            Return r
        End Function
    End Class
End Class
