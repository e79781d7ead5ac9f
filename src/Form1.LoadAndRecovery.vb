' Runs the main window's startup sequence and recovers recordings left unfinished by an earlier
' session. The startup handler restores the language, folders, format, gains, devices and mute
' defaults from My.Settings. It then decides whether to start hidden in the tray, connects the
' engine's level stream, and brings up FFmpeg checks, hotkeys and schedules. Only after settings
' are validated does it call CheckForRecoverySessions, which asks about each orphaned session and
' hands accepted ones to PerformRecovery. PerformRecovery repairs the temporary WAV files, copies
' session values into the engine and settings, exports the recording, and puts the user's gains
' back in a Finally block.
Imports NAudio.CoreAudioApi

Partial Public Class Form1
    Inherits Form
    Implements ILanguageAware

    ' Tiene traccia SOLO delle programmazioni saltate nella sessione corrente

#Region "CAMBIO SKIN CON RICORDA"

    ' Istanza multi-microfono globale
#End Region

#Region "RADIO BUTTONS FOR UNITO/SEPARATO"
#End Region

#Region "TEXT BOX PER CARTELLA"
#End Region

#Region "CONTROLLO GUADAGNO MIC/LOOP"
#End Region

#Region "MIXER"
#End Region

#Region "FORMATS LIST"
#End Region

    Private da As HashSet(Of String)

    ' ===================== FORM LOAD =====================

    Private Sub Form1_Load(sender As Object, e As EventArgs)
        ' The logger is set up before anything else, so every later step, including failures
        ' caught further down, can write to it.
        Logger.Initialize(LogLevel.Info)
        Logger.Info("DORRALIX Recorder avviato", "Startup")

        PlayUiSound(My.Resources.StartAppSoft, False)

        ' BeginInit is paired with EndInit in the Finally block, so EndInit still runs when a
        ' startup step throws and the error dialog is shown.
        BeginInit()
        Try
            ' Inizializza sistema lingua
            Dim savedLang As String = If(String.IsNullOrWhiteSpace(My.Settings.UILanguage), "auto", My.Settings.UILanguage)
            ' Whichever branch runs, savedLang is overwritten here. SetLanguage therefore receives
            ' either the stored UILanguage value or the two-letter code of the OS UI culture, for
            ' example "it" on an Italian system.
            Try
                Dim pref As Object = My.Settings("UILanguage")
                If pref IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(pref.ToString()) Then
                    savedLang = pref.ToString()
                Else
                    savedLang = Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName
                End If
            Catch
                savedLang = Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName
            End Try

            Localization.SetLanguage(savedLang)
            ' The form's Tag is set to a resource key before ApplyToForm walks the form, so the
            ' window itself is included alongside its child controls.
            Me.Tag = "App_Title"
            Localization.ApplyToForm(Me, True)

            ' ===== PULITURA PERCORSO FILE DI SFONDO AL CARICAMENTO =====

            ' Controlla se l'utente vuole ricordare il file di sfondo
            If Not My.Settings.RememberBgFilePath Then
                ' Se non vuole ricordare, pulisci sempre il percorso
                If Not String.IsNullOrEmpty(My.Settings.BgFilePath) Then
                    ' When the user does not want the background file remembered, any stored path
                    ' is wiped and saved at every start.
                    My.Settings.BgFilePath = ""
                    My.Settings.Save()
                End If
            Else
                ' Se vuole ricordare, controlla se il file esiste ancora
                If Not String.IsNullOrEmpty(My.Settings.BgFilePath) Then
                    ' A remembered path that points to a deleted file is cleared and saved, so
                    ' later code never gets a path that is gone.
                    If Not System.IO.File.Exists(My.Settings.BgFilePath) Then
                        ' Il file non esiste più, pulisci il percorso
                        My.Settings.BgFilePath = ""
                        My.Settings.Save()
                    End If
                End If
            End If

            ' ===== FINE PULITURA =====

            enumerator = New MMDeviceEnumerator()

            ' Upgrade silenzioso impostazione input Mic: forza a Mono se mancante o non valida.
            Try
                ' A blank MicInputMode is written back as "Mono" and saved at once. Any other
                ' stored value is left as it is.
                If String.IsNullOrWhiteSpace(My.Settings.MicInputMode) Then
                    My.Settings.MicInputMode = "Mono"
                    My.Settings.Save()
                End If
            Catch
                ' ignora eventuali errori runtime relativi al setting
            End Try

            ' INIT MIC INPUT MODE COMBO
            PopulateInputModeCombo()

            ' The localized format names are split on '|' into formatsList before PopolaFormati
            ' runs. The bitrate list is filled only when a format ended up selected.
            formatsList = Localization.T("Formats_List").Split("|"c)
            PopolaFormati()
            If cboFormato.SelectedItem IsNot Nothing Then PopolaBitratePer(cboFormato.SelectedItem.ToString())
            ' The default recording folder under the user's Music folder is created if it is
            ' missing. It is used whenever LastFolder is empty or no longer exists.
            Dim musicFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.MyMusic)
            Dim defaultRecFolder As String = System.IO.Path.Combine(musicFolder, "DORRALIX Recorder - Recording")

            If Not System.IO.Directory.Exists(defaultRecFolder) Then
                System.IO.Directory.CreateDirectory(defaultRecFolder)
            End If

            If Not String.IsNullOrEmpty(My.Settings.LastFolder) AndAlso System.IO.Directory.Exists(My.Settings.LastFolder) Then
                txtCartella.Text = My.Settings.LastFolder
            Else
                txtCartella.Text = defaultRecFolder
            End If

            ' Bitrate (solo se abilitato dal formato corrente)
            If cboBitrate.Enabled AndAlso cboBitrate.Items.Contains(My.Settings.LastBitrate.ToString()) Then
                ' The saved bitrate is restored only when the combo is enabled for the current
                ' format and lists the exact text. For example, a LastBitrate of 192 needs an item
                ' "192".
                cboBitrate.SelectedItem = My.Settings.LastBitrate.ToString()
            End If

            ' Modalità audio (default = Unito)
            If String.Equals(My.Settings.LastMode, "Separate", StringComparison.OrdinalIgnoreCase) Then
                ' LastMode is compared to "Separate" ignoring case. Any other value, including an
                ' empty one, selects the merged option.
                optSeparato.Checked = True
            Else
                optUnito.Checked = True
            End If

            ' --- Default guadagni registrazione indipendenti (Mic / Loop) ---
            Try
                ' A non-positive or unreadable stored gain is reset to 100 percent. This step runs
                ' again for loopback and background below.
                If My.Settings.RecMicGainPercent <= 0 Then My.Settings.RecMicGainPercent = 100
            Catch
                My.Settings.RecMicGainPercent = 100
            End Try
            Try
                If My.Settings.RecLoopGainPercent <= 0 Then My.Settings.RecLoopGainPercent = 100
            Catch
                My.Settings.RecLoopGainPercent = 100
            End Try
            ' Stored percentages are clamped into the control's range before being assigned,
            ' because an out-of-range Value would throw. For example, with a Maximum of 200, a
            ' stored 250 shows as 200.
            numRecMicGain.Value = Math.Max(numRecMicGain.Minimum, Math.Min(numRecMicGain.Maximum, CDec(My.Settings.RecMicGainPercent)))
            numRecLoopGain.Value = Math.Max(numRecLoopGain.Minimum, Math.Min(numRecLoopGain.Maximum, CDec(My.Settings.RecLoopGainPercent)))

            ' Assicura un valore salvato valido anche per il gain sfondo
            Try
                If My.Settings.RecBgGainPercent <= 0 Then My.Settings.RecBgGainPercent = 100
            Catch
                My.Settings.RecBgGainPercent = 100
            End Try

            ' Applica i defaults selezionati (già presenti nei settings salvati)
            numRecBgGain.Value = Math.Max(numRecBgGain.Minimum, Math.Min(numRecBgGain.Maximum, CDec(My.Settings.RecBgGainPercent)))

            ' Devices are loaded before any selection is restored. A saved ID is applied only when
            ' its combo has items and an ID was stored.
            CaricaDispositivi()

            ' ripristina solo la selezione
            If cboMic.Items.Count > 0 AndAlso Not String.IsNullOrEmpty(My.Settings.LastMicId) Then
                SelectDeviceById(cboMic, My.Settings.LastMicId)
            End If
            If cboOut.Items.Count > 0 AndAlso Not String.IsNullOrEmpty(My.Settings.LastOutId) Then
                SelectDeviceById(cboOut, My.Settings.LastOutId)
            End If


            ' Muti di riproduzione (default) da settings
            Try
                ' If any mute default cannot be read, all three boxes are cleared together rather
                ' than left partly set.
                chkMuteMic.Checked = My.Settings.MuteMicDefault
                chkMuteLoop.Checked = My.Settings.MuteLoopDefault
                chkMuteBg.Checked = My.Settings.MuteBgDefault
            Catch
                chkMuteMic.Checked = False
                chkMuteLoop.Checked = False
                chkMuteBg.Checked = False
            End Try

            ' The current state is snapshotted here and again after SettingsValidator runs, so the
            ' final snapshot matches any values the validator changed.
            SalvaStatoAttualeComePrecedente()

            ' ===== GESTIONE AVVIO IN TRAY =====
            Dim isAutoStartup As Boolean = DetectIfAutoStartup()
            Dim shouldStartInTray As Boolean = False

            ' How the app was launched decides which setting controls a tray start: the
            ' Windows-startup flag or the manual-start flag.
            If isAutoStartup Then
                shouldStartInTray = My.Settings.StartInTrayOnWindowsStartup
            Else
                shouldStartInTray = My.Settings.StartInTrayOnManualStartup
            End If

            If shouldStartInTray Then
                ' A tray start skips the announcement in this block. The hidden window needs no
                ' ShowInTaskbar = False (it recreates the window, which under Mono raises Load again)
                ' nor a minimize (the hide then leaves an empty frame under a window manager).
                Me.Visible = False
                ' Load runs while the form is being shown, which undoes Visible = False: the
                ' hide is queued until the form is up.
                Me.BeginInvoke(New MethodInvoker(AddressOf Me.Hide))
            Else
                ' Se NON parte in tray, annuncia "Programma pronto" normalmente
                If (My.Settings.AnnounceStartup = True) Then
                    ' The ready announcement is spoken only for a visible start and only when
                    ' AnnounceStartup is on.
                    SafeSpeak(Localization.T("Say_Ready"))
                End If
            End If


            ' Collega il motore per ricevere i livelli in streaming ~16 fps
            engine.SetLevelCallback(
                Sub(micDb As Single?, loopDb As Single?)
                    ' rimanda sul thread UI
                    Me.BeginInvoke(New Action(Sub() ShowLevels(micDb, loopDb)))
                End Sub)

            ' ===== TEST FFMPEG AVVIO =====
            Try
                ' An invalid FFmpeg setup produces only a warning, and startup continues. The
                ' hotkey, schedule and skipped-schedule steps share this Try, so an exception from
                ' any of them jumps to the "Errore test FFmpeg" log and skips the steps after it.
                Dim validateResult As FFmpegValidationResult = FFmpegManager.ValidateFFmpeg()
                If Not validateResult.IsValid Then
                    ' FFmpeg non valido all'avvio - mostra avviso ma non bloccare
                    MessageBox.Show(
        Me,
        validateResult.ErrorMessage,
        Localization.T("App_Title"),
        MessageBoxButtons.OK,
        MessageBoxIcon.Warning)
                End If

                ' =============================
                ' KEYBOARD SHORTCUTS SYSTEM
                ' =============================
                shortcutManager = KeyboardShortcutManager.Instance
                ' Reading Me.Handle creates the window handle if it does not exist yet. The
                ' manager gets the handle and loads its settings before global hotkeys are
                ' registered. When global shortcuts are off, the registrations are removed and any
                ' error doing so is ignored.
                shortcutManager.SetWindowHandle(Me.Handle)
                shortcutManager.LoadFromSettings()
                If My.Settings.EnableGlobalShortcuts Then
                    shortcutManager.RegisterGlobalHotkeys()
                Else
                    Try
                        shortcutManager.UnregisterGlobalHotkeys()
                    Catch
                    End Try
                End If

                ' ===== INIZIALIZZA SISTEMA PROGRAMMAZIONI =====
                Try
                    ' A failure in the schedule system is only logged, so the rest of startup
                    ' still runs.
                    InitializeScheduleSystem()
                Catch ex As Exception
                    Log("Errore inizializzazione sistema programmazioni: " & ex.Message)
                End Try

                ' ===== CARICAMENTO PROGRAMMAZIONI SALTATE =====
                Try
                    If Not String.IsNullOrEmpty(My.Settings.SkippedSchedules) Then
                        ' SkippedSchedules holds '|'-separated entries. Each entry is trimmed, and
                        ' blank ones are dropped, so "a| b ||c" adds a, b and c.
                        Dim savedSkipped() As String = My.Settings.SkippedSchedules.Split("|"c)
                        For i As Integer = 0 To savedSkipped.Length - 1 Step 1
                            Dim s As String = savedSkipped(i)
                            If Not String.IsNullOrEmpty(s.Trim()) Then
                                skippedSchedulesThisSession.Add(s.Trim())
                            End If
                        Next
                        Log($"Caricate {skippedSchedulesThisSession.Count} programmazioni saltate: {String.Join(", ", skippedSchedulesThisSession)}")
                        Log($"Setting SkippedSchedules contiene: '{My.Settings.SkippedSchedules}'")
                    End If
                Catch ex As Exception
                    ' If the stored list cannot be parsed, it is erased and saved, so the same
                    ' error does not repeat on the next start.
                    Log("Errore caricamento programmazioni saltate: " & ex.Message)
                    My.Settings.SkippedSchedules = ""
                    My.Settings.Save()
                End Try
            Catch ex As Exception
                Log("Errore test FFmpeg: " & ex.Message)
            End Try

            ' ===== VALIDAZIONE E RIPARAZIONE IMPOSTAZIONI ALL'AVVIO =====
            SettingsValidator.ValidateAndFixOnStartup()
            ' The second snapshot is taken after the validator has repaired settings. Recovery is
            ' checked last, once the form is fully configured and able to show dialogs.
            SalvaStatoAttualeComePrecedente()

            CheckForRecoverySessions()

        Catch ex As Exception
            ' Any exception in the main block ends the remaining steps and shows the localized
            ' startup error with the exception message.
            MessageBox.Show(Me, Localization.T("Msg_ErrStartup", New Object() {ex.Message}), Localization.T("App_Title"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            EndInit()
        End Try

        ' ===== INIZIALIZZA MULTI-MICROFONO =====
        Try
            ' Multi-mic setup sits outside the main Try, so it runs even when the main block
            ' failed. Its own errors are only logged.
            multiMicConfig = New MultiMicConfiguration()
            multiMicConfig.LoadFromSettings()

            UpdateMultiMicIndicator()
            Logger.Info("Multi-Mic inizializzato da settings.", "MultiMic")
        Catch ex As Exception
            Logger.Error("Errore inizializzazione Multi-Mic: " & ex.Message, "MultiMic")
        End Try

        ' ===== INIZIALIZZA TRAY ICON =====
        InitializeTrayIcon()
        ' ===== CONTROLLO AUTO-STARTUP E AGGIORNA PATH SE NECESSARIO =====
        'Controlla che il flag indipendente dalla GUI
        CheckAndUpdateAutoStartPath()
        ' Wire comportamento combo default (prima della personalizzazione label)
        ComboDefaults.WireDefaultComboBehavior(Me)
    End Sub

    ''' <summary>
    ''' Verifica sessioni registrazione non completate e chiede se recuperare
    ''' </summary>
    Private Sub CheckForRecoverySessions()
        ' Any exception during the search or the dialogs stops the loop and shows the
        ' recovery-failed message.
        Try
            ' Cerca sessioni orfane
            Dim orphanedSessions As System.Collections.Generic.List(Of RecoveryManager.SessionManifest) = RecoveryManager.FindOrphanedSessions()

            ' A null or empty result means nothing to recover, and the method returns without
            ' showing anything.
            If orphanedSessions Is Nothing OrElse orphanedSessions.Count = 0 Then
                ' Nessuna sessione da recuperare
                Logger.Info("Nessuna sessione da recuperare trovata", "Recovery")
                Return
            End If

            ' Trovate sessioni orfane
            Logger.Info($"Trovate {orphanedSessions.Count} sessioni da recuperare", "Recovery")

            ' Mostra dialog per ogni sessione trovata
            For Each session In orphanedSessions

                ' Archivia manifest orfano (cleanup disco)
                RecoveryManager.ArchiveOrphanedManifest(session)

                ' Verifica preventiva: file esistono?
                If Not RecoveryManager.ValidateSessionFiles(session) Then
                    ' Each manifest is archived before its files are checked, so a session is
                    ' archived even if the user later postpones it. Sessions whose files are
                    ' missing are announced, their manifest is deleted (errors ignored), and the
                    ' loop moves to the next session.
                    Logger.Warning($"Sessione {session.SessionId}: file mancanti, skip recovery", "Recovery")
                    SafeSpeak(Localization.T("Recovery_NoFilesFound"))
                    Try : RecoveryManager.DeleteManifest(session) : Catch : End Try
                    Continue For
                End If

                SafeSpeak(Localization.T("Say_RecoveryFound"))

                ' The dialog's result picks the action: Yes recovers, No deletes, and Cancel stops
                ' the loop so the sessions after it are left for a later check.
                Using dlg As New FormRecovery(session)
                    Dim result As DialogResult = dlg.ShowDialog(Me)

                    Logger.Info($"Dialog result: {result}", "Recovery")

                    Select Case result
                        Case DialogResult.Yes ' Recupera
                            Logger.Info($"Utente ha scelto RECUPERA per sessione {session.SessionId}", "Recovery")
                            PerformRecovery(session)

                        Case DialogResult.No ' Elimina
                            Logger.Info($"Utente ha scelto ELIMINA per sessione {session.SessionId}", "Recovery")
                            DeleteRecoverySession(session)
                            SafeSpeak(Localization.T("Say_RecoveryDeleted"))

                        Case DialogResult.Cancel ' Decide dopo
                            Logger.Info($"Recovery posticipato per sessione {session.SessionId}", "Recovery")
                            ' Esci dal loop senza processare altre sessioni
                            Exit For

                        ' Any other result is only logged, and the loop goes on to the next
                        ' session.
                        Case Else
                            Logger.Warning($"Dialog result sconosciuto: {result}", "Recovery")
                    End Select
                End Using
            Next

        Catch ex As Exception
            Logger.Error($"Errore check recovery: {ex.Message}", "Recovery")
            Logger.Error($"Stack: {ex.StackTrace}", "Recovery")

            MessageBox.Show(
            Me,
            String.Format(Localization.T("Recovery_Failed"), ex.Message),
            Localization.T("App_Title"),
            MessageBoxButtons.OK,
            MessageBoxIcon.Error
        )
        End Try
    End Sub

    ''' <summary>
    ''' Gestisce il recupero di una sessione di registrazione non completata
    ''' </summary>
    ''' <param name="session">Manifest della sessione da ripristinare</param>
    Private Sub PerformRecovery(session As RecoveryManager.SessionManifest)
        ' Errors thrown anywhere in recovery, including missing files, failed repairs or an empty
        ' export, reach the outer Catch, which shows the message together with the stack trace.
        Try
            Logger.Info($"Avvio recovery sessione {session.SessionId}", "Recovery")
            SafeSpeak("Avvio recupero registrazione")


            ' ===== VERIFICA E RIPARA FILE AUDIO =====
            Dim micPathValidated As String = session.TempMicPath
            Dim loopPathValidated As String = session.TempLoopPath

            ' Verifica esistenza file
            If Not System.IO.File.Exists(session.TempMicPath) Then
                ' Both the mic and the loopback temporary files must exist. Either one missing
                ' aborts recovery before any repair or export.
                Throw New System.IO.FileNotFoundException($"File mic non trovato: {session.TempMicPath}")
            End If

            If Not System.IO.File.Exists(session.TempLoopPath) Then
                Throw New System.IO.FileNotFoundException($"File loop non trovato: {session.TempLoopPath}")
            End If

            ' Test lettura file mic (NAudio può coesistere con FFmpeg)
            Dim micNeedsRepair As Boolean = False
            Dim loopNeedsRepair As Boolean = False
            Try
                ' Opening the file with WaveFileReader is the readability test. A header that
                ' fails to parse marks the file for repair instead of failing recovery.
                Using testReader As New NAudio.Wave.WaveFileReader(session.TempMicPath)
                    ' File leggibile
                End Using
            Catch ex As Exception
                Logger.Warning($"File mic corrotto, tento riparazione: {ex.Message}", "Recovery")
                micNeedsRepair = True
            End Try

            ' Test lettura file loop
            Try
                Using testReader As New NAudio.Wave.WaveFileReader(session.TempLoopPath)
                    ' File leggibile
                End Using
            Catch ex As Exception
                Logger.Warning($"File loop corrotto, tento riparazione: {ex.Message}", "Recovery")
                loopNeedsRepair = True
            End Try

            ' Riparazione MIC se necessaria
            If micNeedsRepair Then
                ' The repaired copy is written as mic_repaired.wav in the session's temp folder,
                ' and the original file is left untouched. A sample rate of 0 in the manifest
                ' falls back to 48000, and 2 is passed for the channel argument.
                micPathValidated = System.IO.Path.Combine(session.TempDirectory, "mic_repaired.wav")

                ' Usa sample rate salvato nel manifest o default
                Dim micSampleRate As Integer = If(session.MicSampleRate > 0, session.MicSampleRate, 48000)

                Logger.Info($"Riparazione mic con sample rate: {micSampleRate} Hz", "Recovery")

                ' If the repair fails, recovery stops by throwing. A partly repaired file is never
                ' exported.
                If Not AudioEngine.RepairCorruptedWavFile(session.TempMicPath, micPathValidated, micSampleRate, 2) Then
                    Throw New Exception("Impossibile riparare file mic corrotto")
                End If

                SafeSpeak("File microfono riparato")
            End If

            ' Riparazione LOOP se necessaria
            If loopNeedsRepair Then
                ' The loopback file is repaired the same way into loop_repaired.wav, with the same
                ' 48000 fallback when the manifest has no rate.
                loopPathValidated = System.IO.Path.Combine(session.TempDirectory, "loop_repaired.wav")

                ' Usa sample rate salvato nel manifest o default
                Dim loopSampleRate As Integer = If(session.LoopSampleRate > 0, session.LoopSampleRate, 48000)

                Logger.Info($"Riparazione loop con sample rate: {loopSampleRate} Hz", "Recovery")

                If Not AudioEngine.RepairCorruptedWavFile(session.TempLoopPath, loopPathValidated, loopSampleRate, 2) Then
                    Throw New Exception("Impossibile riparare file loop corrotto")
                End If

                SafeSpeak("File loopback riparato")
            End If

            Logger.Info($"File validati: mic={micPathValidated}, loop={loopPathValidated}", "Recovery")

            ' ===== VERIFICA CARTELLA DESTINAZIONE =====
            If Not System.IO.Directory.Exists(session.DestinationFolder) Then
                Logger.Warning($"Cartella destinazione non esiste, la creo: {session.DestinationFolder}", "Recovery")
                ' A missing destination folder is created, so the export does not fail just
                ' because the folder was removed.
                System.IO.Directory.CreateDirectory(session.DestinationFolder)
            End If

            ' ===== DETERMINA MODALITÀ EXPORT =====
            Dim exportMode As SaveMode

            ' Only the exact, case-sensitive string "Merged" selects a merged export. Any other
            ' value, including null, exports separate files.
            If session.SaveMode = "Merged" Then
                exportMode = SaveMode.Merged
            Else
                exportMode = SaveMode.Separate
            End If

            Logger.Info($"Modalità export: {exportMode}", "Recovery")

            ' ===== APPLICA GAIN DALLA SESSIONE RECUPERATA =====
            ' Salva gain attuali
            Dim originalMicGain As Integer = My.Settings.RecMicGainPercent
            Dim originalLoopGain As Integer = My.Settings.RecLoopGainPercent
            Dim originalBgGain As Integer = My.Settings.RecBgGainPercent

            Try
                ' Applica gain dalla sessione recuperata
                My.Settings.RecMicGainPercent = session.RecMicGainPercent
                My.Settings.RecLoopGainPercent = session.RecLoopGainPercent
                My.Settings.RecBgGainPercent = session.RecBgGainPercent

                Logger.Info($"Gain applicati: Mic={session.RecMicGainPercent}, Loop={session.RecLoopGainPercent}", "Recovery")

                ' Applica gain al motore per compatibilità
                engine.SetRecordingGains(session.RecMicGainPercent, session.RecLoopGainPercent)

                ' The export names the files from the engine's start time and reads its mic input
                ' mode, so both are handed on from the session, like the extra mic paths below.
                Dim startField As System.Reflection.FieldInfo = engine.GetType().GetField("recordingStartTime", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
                ' The engine's private fields are looked up by name. If a field is not found,
                ' nothing is set and the export uses whatever the engine already holds.
                If startField IsNot Nothing Then
                    startField.SetValue(engine, session.StartTime)
                End If
                Dim modeField As System.Reflection.FieldInfo = engine.GetType().GetField("micInputMode", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
                If modeField IsNot Nothing Then
                    modeField.SetValue(engine, session.MicInputMode)
                End If

                ' ===== RIPRISTINA MICROFONI AGGIUNTIVI =====
                If session.AdditionalMicConfigs IsNot Nothing AndAlso session.AdditionalMicConfigs.Count > 0 Then
                    Logger.Info($"Recovery: ripristino {session.AdditionalMicConfigs.Count} microfoni aggiuntivi con compensazione latenza", "Recovery")

                    ' Accedi al campo privato tramite reflection
                    Dim field As System.Reflection.FieldInfo = engine.GetType().GetField("additionalTempMicPaths", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)

                    ' Extra mic paths are collected in manifest order. Files that no longer exist
                    ' are logged and left out, so the list can be shorter than
                    ' AdditionalMicConfigs.
                    If field IsNot Nothing Then
                        Dim paths As New List(Of String)
                        For Each micInfo In session.AdditionalMicConfigs
                            If System.IO.File.Exists(micInfo.TempPath) Then
                                ' ===== GESTIONE CORRUZIONE MICROFONI EXTRA (Safe Mode) =====
                                Dim extraMicPath As String = micInfo.TempPath
                                Dim extraNeedsRepair As Boolean = False
                                Try
                                    Using testReader As New NAudio.Wave.WaveFileReader(micInfo.TempPath)
                                        ' File leggibile
                                    End Using
                                Catch
                                    extraNeedsRepair = True
                                End Try

                                If extraNeedsRepair Then
                                    Logger.Warning($"Mic aggiuntivo corrotto, riparo: {micInfo.DeviceName}", "Recovery")
                                    ' The repaired file's name counts from 2 using the mics kept
                                    ' so far. For example, if the first extra mic is repaired it
                                    ' becomes mic_add_2_repaired.wav, and if that succeeds the
                                    ' next one repaired becomes mic_add_3_repaired.wav.
                                    Dim repairedExtraPath As String = System.IO.Path.Combine(session.TempDirectory, $"mic_add_{paths.Count + 2}_repaired.wav")
                                    ' The sample rate falls back in this order: the mic's own
                                    ' rate, then the session's main mic rate, then 48000.
                                    Dim srate As Integer = If(micInfo.SampleRate > 0, micInfo.SampleRate, If(session.MicSampleRate > 0, session.MicSampleRate, 48000))
                                    If AudioEngine.RepairCorruptedWavFile(micInfo.TempPath, repairedExtraPath, srate, 2) Then
                                        extraMicPath = repairedExtraPath
                                    Else
                                        Logger.Error($"Impossibile riparare mic aggiuntivo: {micInfo.DeviceName}", "Recovery")
                                        Continue For ' Salta questo mic
                                    End If
                                End If
                                ' ===== FINE GESTIONE CORRUZIONE =====

                                paths.Add(extraMicPath)
                                Logger.Info($"Mic aggiuntivo {paths.Count} recuperato: {micInfo.DeviceName}", "Recovery")
                            Else
                                Logger.Warning($"Mic aggiuntivo non trovato: {micInfo.TempPath}", "Recovery")
                            End If
                        Next
                        ' The engine's extra-mic list is replaced as a whole. When the session has
                        ' no extra mics, the field is not touched at all.
                        field.SetValue(engine, paths)
                        Logger.Info($"Recovery: {paths.Count} microfoni aggiuntivi pronti per export", "Recovery")
                    End If
                End If

                ' ===== ESEGUI EXPORT =====
                Dim exportedFiles As System.Collections.Generic.List(Of String) = Nothing

                Logger.Info("Inizio export...", "Recovery")


                If exportMode = SaveMode.Separate Then
                    Logger.Info("Export modalità Separate", "Recovery")

                    ' Both export paths take the validated files, which may be repaired copies,
                    ' plus the session's format and bitrate. Progress is only written to the log.
                    exportedFiles = engine.ExportSeparateFromDisk(
                    micPathValidated,
                    loopPathValidated,
                    session.DestinationFolder,
                    session.OutputFormat,
                    session.Bitrate,
                    AddressOf HandleEngineLog,
                    Sub(pct) Logger.Info($"Progress: {pct}%", "Recovery")
                )
                Else
                    Logger.Info("Export modalità Merged", "Recovery")

                    exportedFiles = engine.ExportMergedFromDisk(
                    micPathValidated,
                    loopPathValidated,
                    session.DestinationFolder,
                    session.OutputFormat,
                    session.Bitrate,
                    AddressOf HandleEngineLog,
                    Sub(pct) Logger.Info($"Progress: {pct}%", "Recovery")
                )
                End If

                ' ===== VERIFICA RISULTATO =====
                If exportedFiles Is Nothing OrElse exportedFiles.Count = 0 Then
                    ' A null or empty file list counts as a failure, so cleanup never runs unless
                    ' at least one output file exists.
                    Throw New Exception("Export non ha prodotto file")
                End If

                Logger.Info($"Export completato: {exportedFiles.Count} file creati", "Recovery")

                ' ===== RILASCIA FILE HANDLES PRIMA DELLA PULIZIA =====
                ' Rilascia handle del motore audio (include mic aggiuntivi)
                Try
                    ' The extra-mic list is emptied after the export, so the engine no longer
                    ' refers to the temporary files about to be removed.
                    Dim field As System.Reflection.FieldInfo = engine.GetType().GetField("additionalTempMicPaths", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
                    If field IsNot Nothing Then
                        field.SetValue(engine, New List(Of String)())

                    End If
                Catch
                    ' Ignora errori reflection
                End Try

                ' Forza garbage collection per rilasciare file handles
                Try
                    ' Two collections with a finalizer wait in between, plus a 500 ms pause, let
                    ' unreachable readers and writers close their files before
                    ' CleanupRecoveryFiles runs.
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                    GC.Collect()
                    Threading.Thread.Sleep(500) ' Aspetta 500ms per finalizzazione
                    Logger.Info("File handles rilasciati", "Recovery")
                Catch
                    ' Ignora errori GC
                End Try

                ' ===== SUCCESSO =====
                SafeSpeak(Localization.T("Say_RecoverySuccess"))

                ' The success dialog lists each exported path on its own line below the localized
                ' message.
                MessageBox.Show(
            Me,
             Localization.T("Recovery_Success") & vbCrLf & vbCrLf &
            String.Join(vbCrLf, exportedFiles),
            Localization.T("App_Title"),
            MessageBoxButtons.OK,
            MessageBoxIcon.Information
        )

                ' ===== CLEANUP COMPLETO =====
                ' Rimuovi file temporanei e cartella recovery
                Logger.Info("Pulizia file temporanei...", "Recovery")
                ' Temporary files and the recovery folder are cleaned up only on this success
                ' path. Any earlier exception leaves them on disk for another attempt.
                CleanupRecoveryFiles(session)

                ' Pulisci anche la cartella recovery se vuota
                RecoveryManager.CleanupRecoveryFolder()

                Logger.Info("Recovery completato con successo", "Recovery")

            Finally
                ' ===== RIPRISTINA GAIN ORIGINALI =====
                My.Settings.RecMicGainPercent = originalMicGain
                My.Settings.RecLoopGainPercent = originalLoopGain
                My.Settings.RecBgGainPercent = originalBgGain
                Logger.Info("Gain originali ripristinati", "Recovery")
            End Try

        Catch ex As Exception
            ' The failure dialog adds the full stack trace after the localized message.
            Logger.Error($"ERRORE RECOVERY: {ex.Message}", "Recovery")
            Logger.Error($"Stack trace: {ex.StackTrace}", "Recovery")

            MessageBox.Show(
        Me,
         String.Format(Localization.T("Recovery_Failed"), ex.Message) & vbCrLf & vbCrLf & ex.StackTrace,
        Localization.T("App_Title"),
        MessageBoxButtons.OK,
        MessageBoxIcon.Error
    )
        End Try
    End Sub

    ''' <summary>
    ''' Shifts a WAV in time by the given latency and writes the result to outputPath. A positive
    ''' latencyMs adds leading zero bytes, a negative one drops audio from the start, and 0 copies
    ''' the file unchanged, overwriting any existing output.
    ''' </summary>
    Private Sub ApplyLatencyCompensation(inputPath As String, outputPath As String, latencyMs As Integer, sampleRate As Integer)
        If latencyMs = 0 Then
            System.IO.File.Copy(inputPath, outputPath, True)
            Return
        End If

        Using reader As New NAudio.Wave.WaveFileReader(inputPath)
            Dim format As NAudio.Wave.WaveFormat = reader.WaveFormat
            Dim channels As Integer = format.Channels
            ' The byte shift is worked out from the passed sampleRate, but the reader's own
            ' channel count and sample size. The output keeps the input's WaveFormat.
            Dim bytesPerSample As Integer = format.BitsPerSample \ 8

            ' Calcola bytes da aggiungere/rimuovere (silenzio o skip)
            ' Byte = ms * (SR/1000) * ch * bytesPerSample
            Dim offsetBytes As Long = CLng(latencyMs / 1000.0 * sampleRate) * channels * bytesPerSample

            Using writer As New NAudio.Wave.WaveFileWriter(outputPath, format)
                If latencyMs > 0 Then
                    ' Ritardo: Scrivi silenzio iniziale
                    Dim silenceBuffer(CInt(offsetBytes) - 1) As Byte
                    writer.Write(silenceBuffer, 0, silenceBuffer.Length)

                    ' Copia il resto
                    Dim buffer(81920 - 1) As Byte
                    Dim bytesRead As Integer
                    Do
                        bytesRead = reader.Read(buffer, 0, buffer.Length)
                        If bytesRead > 0 Then writer.Write(buffer, 0, bytesRead)
                    Loop While bytesRead > 0
                Else
                    ' Anticipo: Salta l'inizio (tronca)
                    Dim skipBytes As Long = Math.Abs(offsetBytes)
                    ' For a negative latency, the reader's data position moves forward by the
                    ' offset, capped at the data length. A shift longer than the file therefore
                    ' produces an output with no audio samples.
                    reader.Position = Math.Min(skipBytes, reader.Length)

                    Dim buffer(81920 - 1) As Byte
                    Dim bytesRead As Integer
                    Do
                        ' The rest of the audio after the skipped start is copied in the same
                        ' 81920-byte chunks as the delay branch.
                        bytesRead = reader.Read(buffer, 0, buffer.Length)
                        If bytesRead > 0 Then writer.Write(buffer, 0, bytesRead)
                    Loop While bytesRead > 0
                End If
            End Using
        End Using
    End Sub

End Class
