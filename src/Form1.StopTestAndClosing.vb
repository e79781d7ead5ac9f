Imports System.Runtime.InteropServices ' Per l'hook globale della tastiera
Imports System.IO
Imports System.Drawing.Drawing2D ' Per il ridimensionamento di alta qualità
Imports System.Reflection ' Per il controllo dei metadati e delle risorse dell'assembly
Imports Microsoft.Win32 ' Per il Plug and Play utente
Imports System.Speech.Synthesis ' Per sintesi vocale
Imports NAudio.Wave
Imports NAudio.CoreAudioApi ' Per accesso a WASAPI e DORRALIX
Imports NAudio.Wave.SampleProviders


Partial Public Class Form1
    Inherits Form
    Implements ILanguageAware

    ' === VARIABILI PER GESTIONE COMPORTAMENTO FINESTRA ===
    ' === GESTIONE TRAY NOTIFICATION ===
    Private Sub BtnStop_Click(sender As Object, e As EventArgs)
        Try
            btnStop.Enabled = False           ' <— evita doppio click
            Dim finalElapsed As TimeSpan = GetRecordingDuration()
            Dim capturedElapsed As String = FormatElapsedTime(finalElapsed)
            ' The elapsed time must be captured before these resets. GetRecordingDuration reads
            ' the start and pause fields, and clearing them first would give a wrong duration.
            recordingStartTime = Nothing      ' <— reset anti-stale
            totalPausedTime = TimeSpan.Zero
            pauseStartTime = Nothing
            PlayUiSound(My.Resources.StopRecording, False)
            SafeSpeak(Localization.T("Say_RecStoppedProcessing"))
            ' The beep timer fires at once and then every 1000 ms on a thread-pool thread, not the
            ' UI thread. Every exit path must dispose it: the fully-stopped callback below, or one
            ' of the catch blocks.
            processBeepTimer = New Threading.Timer(
                AddressOf ProcessingBeepCallback,
                Nothing,
                0,
                1000                          ' bip ogni 1s
            )

            engine.StopRecording(
    AddressOf HandleEngineLog,
    Sub()
    End Sub,
    Sub()                               ' OnFullyStopped
        Try
            ' This callback can run off the UI thread, so only the timer is handled here. All
            ' control updates go through BeginInvoke.
            processBeepTimer?.Dispose()
            processBeepTimer = Nothing
        Catch
            ' Nessuna azione - gestiamo errori nella UI thread
        End Try
        Try
            ' BeginInvoke throws when the handle does not exist, so the check skips the UI reset
            ' if the form is closing or already gone.
            If Me.IsHandleCreated AndAlso Not Me.IsDisposed Then
                Me.BeginInvoke(Sub()
                                   isRecordingUI = False
                                   isAutomaticRecording = False
                                   UpdateTrayTooltip()
                                   btnAvvia.Enabled = True
                                   btnPausa.Enabled = False
                                   btnStop.Enabled = False
                                   btnPausa.Text = Localization.T("Btn_Pausa")
                                   btnStop.Text = Localization.T("Btn_Stop")
                                   ' ↓ ricarica bitrate
                                   If cboFormato.SelectedItem IsNot Nothing Then
                                       PopolaBitratePer(cboFormato.SelectedItem.ToString())
                                   End If
                                   btnAvvia.Focus()
                               End Sub)
            End If
        Catch
        End Try
    End Sub,
            Sub(percent As Integer) ' OnExportProgress
                ' VOID: Mantenuto senza aggiornamenti UI per progresso barra
            End Sub)

        Catch ex As ExportException
            ' The beep timer was started before StopRecording. If the call throws, the timer has
            ' to be disposed here or the beeps keep going.
            Try
                processBeepTimer?.Dispose()
                processBeepTimer = Nothing
            Catch
                ' Nessuna azione - gestiamo errori nella UI thread
            End Try
            MessageBox.Show(Me, $"Errore esportazione ({ex.ExportFormat}): {ex.Message}", Localization.T("App_Title"),
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Only Avvia is re-enabled on error. btnStop stays disabled from the start of this
            ' handler.
            btnAvvia.Enabled = True ' Abilita avvio generale dopo errore export
            btnAvvia.Focus()
            SafeSpeak($"Errore esportazione {ex.ExportFormat}")
        Catch ex As FFmpegException
            Try
                processBeepTimer?.Dispose()
                processBeepTimer = Nothing
            Catch
                ' Nessuna azione - gestiamo errori nella UI thread
            End Try
            MessageBox.Show(Me, $"Errore FFmpeg: {ex.Message}", Localization.T("App_Title"),
                    MessageBoxButtons.OK, MessageBoxIcon.Error)
            btnAvvia.Enabled = True ' Abilita avvio generale dopo errore FFmpeg
            btnAvvia.Focus()
            SafeSpeak("Errore elaborazione audio")
        Catch ex As Exception
            Try
                processBeepTimer?.Dispose()
                processBeepTimer = Nothing
            Catch
                ' Nessuna azione - gestiamo errori nella UI thread
            End Try
            MessageBox.Show(Me, Localization.T("Msg_ErrStopRec", ex.Message), Localization.T("App_Title"),
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            btnAvvia.Enabled = True
            btnAvvia.Focus()
            SafeSpeak("Errore arresto registrazione. " & ex.Message)
        End Try
    End Sub

    Private Sub OnRecordingReady()
        ' The engine can call this from another thread, so the method re-posts itself to the UI
        ' thread and returns.
        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub() OnRecordingReady())
            Return
        End If

        Try
            Logger.Info("OnRecordingReady: Sblocco UI", "Form1")
        Catch ex As Exception
            Logger.Error($"Errore OnRecordingReady: {ex.Message}", "Form1")
        End Try
    End Sub

    ' === Callback da motore per sbloccare UI dopo Stop completato ===
    Private Sub OnRecordingDone()
        ' Assicurati di eseguire sulla UI thread
        If Me.InvokeRequired Then
            ' Same marshalling as OnRecordingReady. Everything after this point runs on the UI
            ' thread.
            Me.BeginInvoke(Sub() OnRecordingDone())
            Return
        End If

        Try
            Logger.Info("OnRecordingDone: Operazione completata, aggiorno UI", "Form1")

            ' Resetta flag e pulsanti
            isRecordingUI = False
            isAutomaticRecording = False

            ' Ripristina stato iniziale pulsanti
            btnAvvia.Enabled = True
            btnStop.Enabled = False
            btnPausa.Enabled = False
            btnPausa.Text = Localization.T("Btn_Pausa")

            ' Aggiorna tooltip tray
            Try
                UpdateTrayTooltip()
            Catch
            End Try

            ' Focus all'utente per annuncio auto-rec
            btnAvvia.Focus()

            Logger.Info("UI sbloccata dopo timeout auto-rec", "Form1")

        Catch ex As Exception
            Logger.Error($"Errore OnRecordingDone: {ex.Message}", "Form1")
        End Try
    End Sub

    Private Sub BtnTestRec_Click(sender As Object, e As EventArgs)
        Try
            If Not isTestUI Then
                ' --------- FASE "Avvia Test Record" (toggle ON) ----------

                ' 0) Validazioni di base
                If cboMic.SelectedItem Is Nothing Then
                    MessageBox.Show(Me, Localization.T("Msg_SelectMic"), Localization.T("App_Title"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    cboMic.Focus()
                    Exit Sub
                End If
                If cboOut.SelectedItem Is Nothing Then
                    MessageBox.Show(Me, Localization.T("Msg_SelectOut"), Localization.T("App_Title"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    cboOut.Focus()
                    Exit Sub
                End If

                ' 1) Prendi i device selezionati
                Dim devMic As NAudio.CoreAudioApi.MMDevice = DirectCast(cboMic.SelectedItem, DeviceItem).Device
                Dim devOut As NAudio.CoreAudioApi.MMDevice = DirectCast(cboOut.SelectedItem, DeviceItem).Device

                ' 2) Salva i device selezionati nelle impostazioni
                Dim md = TryCast(cboMic.SelectedItem, DeviceItem)
                If md IsNot Nothing Then My.Settings.LastMicId = md.Id
                Dim od = TryCast(cboOut.SelectedItem, DeviceItem)
                If od IsNot Nothing Then My.Settings.LastOutId = od.Id
                My.Settings.Save()
                ' Se c'è preview attivo, fermalo per evitare device occupati
                If rtMon IsNot Nothing AndAlso rtMon.IsActive Then
                    Try
                        rtMon.StopMonitor()
                    Catch
                    End Try
                End If

                ' 3) Applica i gain ai canali di ENGINE PRIMA di avviare la capture di test
                Try
                    ' Gains are set on the engine before the capture starts. If setting them
                    ' fails, the test still runs with whatever gains the engine already holds.
                    engine.SetRecordingGains(My.Settings.RecMicGainPercent, My.Settings.RecLoopGainPercent)
                Catch
                End Try

                ' 4) Avvia la capture di test
                engine.StartTestCapture(
                        devMic,
                        devOut,
                        10,
                        AddressOf HandleEngineLog,
                        Sub(path)
                            ' Sposta l'intera gestione sulla UI thread per maggiore sicurezza
                            Me.BeginInvoke(Sub()
                                               btnTestRec.Enabled = False
                                               OnTestReady(path)
                                           End Sub)
                        End Sub)

                ' 5) Imposta flag + UI in “modalità test”
                isRecordingUI = True
                ' The test flags and UI are set only after StartTestCapture has returned without
                ' throwing. If it throws, the catch block resets the flags and the button text.
                isTestUI = True
                testStartTime = DateTime.Now

                btnAvvia.Enabled = False
                btnPausa.Enabled = False
                btnStop.Enabled = False
                btnTestRec.Text = Localization.T("Btn_StopTestRec")

                SafeSpeak(Localization.T("Say_TestRecStarted"))
                btnTestRec.Focus()

            Else
                ' --------- FASE "Interrompi Test" (toggle OFF) ----------

                ' Disabilita immediatamente per prevenire interruzioni multiple
                btnTestRec.Enabled = False

                ' The button was disabled just above and stays disabled. OnTestReady re-enables it
                ' once the engine reports the result of the test.
                SafeSpeak(Localization.T("Say_TestRecInterrupted"))

                ' Ferma l'engine
                engine.StopTestCapture(AddressOf HandleEngineLog)
            End If

        Catch ex As Exception
            MessageBox.Show(Me, $"Errore test: {ex.Message}", Localization.T("App_Title"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            SafeSpeak("Errore test")
            isRecordingUI = False
            isTestUI = False
            btnTestRec.Text = Localization.T("Btn_StartTestRec")
            btnTestRec.Enabled = True  ' ← riabilita bottone in caso di errore
        End Try
    End Sub


    Private Sub OnTestReady(path As String)
        Try
            ' Riabilita pulsante test (engine non registra più)
            btnTestRec.Enabled = True

            ' An empty path or a missing file means there is nothing to play back, so the UI goes
            ' straight back to idle.
            If String.IsNullOrEmpty(path) OrElse Not File.Exists(path) Then

                ' Nessun file valido => reset UI
                isRecordingUI = False
                isTestUI = False
                btnTestRec.Text = Localization.T("Btn_StartTestRec")
                btnAvvia.Enabled = True
                btnPausa.Enabled = False
                btnStop.Enabled = False
                btnAvvia.Focus()
                Exit Sub
            End If
            SafeSpeak(Localization.T("Say_TestRecPlaybackStarting"))
            PlayTempAndCleanup(path)
        Catch ex As Exception
            MessageBox.Show(Me, $"Errore test: {ex.Message}", Localization.T("App_Title"),
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub


    ''' <summary>
    ''' Each handler is removed before Stop. Stop raises PlaybackStopped, which would run
    ''' TestPlayback_Stopped, reset the test UI and delete the folder of engine.LastTestFilePath
    ''' while the new playback is being set up.
    ''' </summary>
    Private Sub PlayTempAndCleanup(path As String)
        Try
            ' Defensive cleanup del player precedente
            Try
                If testPlaybackOut IsNot Nothing Then
                    RemoveHandler testPlaybackOut.PlaybackStopped, AddressOf TestPlayback_Stopped
                    testPlaybackOut.Stop()
                    testPlaybackOut.Dispose()
                    testPlaybackOut = Nothing
                End If
            Catch
            End Try

            Try
                If testPlaybackReader IsNot Nothing Then
                    testPlaybackReader.Dispose()
                    testPlaybackReader = Nothing
                End If
            Catch
            End Try

            ' Avvia nuova playback
            testPlaybackReader = New WaveFileReader(path)
            Dim devOut = DirectCast(cboOut.SelectedItem, DeviceItem).Device
            ' Shared mode, no event sync and 80 ms latency. Playback uses the output device
            ' currently selected in cboOut.
            testPlaybackOut = New WasapiOut(devOut, AudioClientShareMode.Shared, False, 80)
            testPlaybackOut.Init(testPlaybackReader)
            AddHandler testPlaybackOut.PlaybackStopped, AddressOf TestPlayback_Stopped
            testPlaybackOut.Play()

        Catch ex As Exception
            MessageBox.Show(Me, $"Errore riproduzione test: {ex.Message}", Localization.T("App_Title"),
                            MessageBoxButtons.OK, MessageBoxIcon.Error)

            ' Fallback cleanup se la playback non parte
            TestPlayback_Stopped(Me, EventArgs.Empty)
        End Try
    End Sub


    Private Sub TestPlayback_Stopped(sender As Object, e As EventArgs)
        ' 1) Rimuovi l’handler e fai Dispose del WasapiOut (senza Stop!)
        Try
            If testPlaybackOut IsNot Nothing Then
                RemoveHandler testPlaybackOut.PlaybackStopped, AddressOf TestPlayback_Stopped
                testPlaybackOut.Dispose()
                testPlaybackOut = Nothing
            End If
        Catch
        End Try

        ' 2) Fai Dispose del WaveFileReader
        Try
            If testPlaybackReader IsNot Nothing Then
                testPlaybackReader.Dispose()
                testPlaybackReader = Nothing
            End If
        Catch
        End Try

        ' --- Pulizia UI/Toggle e cartella ---
        SafeSpeak(Localization.T("Say_TestRecPlaybackEnded"))
        isRecordingUI = False
        isTestUI = False
        btnTestRec.Text = Localization.T("Btn_StartTestRec")
        btnAvvia.Enabled = True
        btnPausa.Enabled = False
        btnStop.Enabled = False
        btnAvvia.Focus()

        Try
            ' The whole folder of the test file is deleted recursively. The reader is disposed
            ' above first, so the open file does not block the delete. Any failure here is
            ' swallowed, and the folder then stays on disk.
            Dim tmp As String = IO.Path.GetDirectoryName(engine.LastTestFilePath)
            If Not String.IsNullOrEmpty(tmp) AndAlso IO.Directory.Exists(tmp) Then
                IO.Directory.Delete(tmp, True)
            End If
        Catch
        End Try
    End Sub

    Private Sub TogglePauseUI()
        If engine Is Nothing OrElse Not engine.IsRecording Then
            SafeSpeak(Localization.T("Say_NoRec"))
            Exit Sub
        End If
        ' TogglePause returns the state after the toggle, so True means the engine has just
        ' entered pause.
        Dim isPaused As Boolean = engine.TogglePause()   ' True = ora in pausa
        If isPaused Then
            pauseStartTime = DateTime.Now
        Else
            ' Nothing for a DateTime is DateTime.MinValue. Without this check, a resume with no
            ' recorded pause start would add years to the paused total. Example: paused at
            ' 10:00:00 and resumed at 10:00:30 adds 30 s.
            If pauseStartTime <> Nothing Then
                totalPausedTime += (DateTime.Now - pauseStartTime)
                pauseStartTime = Nothing               ' <— reset
            End If
        End If
        btnPausa.Text = If(isPaused, Localization.T("Btn_Resume"), Localization.T("Btn_Pausa"))
        btnStop.Text = If(isPaused, Localization.T("Btn_StopWhilePaused"), Localization.T("Btn_Stop"))
    End Sub
    ' === GESTIONE CHIUSURA FINESTRA PER IMPEDIRE EXIT DURANTE REGISTRAZIONE ===
    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs)
        ' Se non stiamo uscendo intenzionalmente dal tray, gestisci la riduzione
        If Not isExitingFromTray AndAlso e.CloseReason = CloseReason.UserClosing AndAlso My.Settings.MinimizeToTrayOnClose Then
            ' Only a user close is turned into hide-to-tray. Windows shutdown, Application.Exit
            ' and an exit from the tray menu fall through to the full shutdown below.
            e.Cancel = True
            HideToTray()
            Return
        End If

        ' Stop realtime monitor before exiting
        Dim previewWasActive As Boolean = rtMon IsNot Nothing AndAlso rtMon.IsActive
        Try
            If rtMon IsNot Nothing AndAlso rtMon.IsActive Then
                rtMon.StopMonitor()
            End If
        Catch
        End Try


        ' Save last used folder from txtFolderOut before saving settings
        Try
            SaveFolderFromTextbox()
        Catch
        End Try

        ' The monitor is stopped and the folder saved before this prompt. Answering No keeps the
        ' form open and starts the preview monitor again if it was running.
        If engine IsNot Nothing AndAlso engine.IsRecording Then
            If MessageBox.Show(Me, Localization.T("Msg_RecInProgressExit"), Localization.T("App_Title"),
                               MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                ' The exit was refused, so a later close goes back to the tray again.
                isExitingFromTray = False
                If previewWasActive Then TogglePreviewUI()
                e.Cancel = True
                Exit Sub
            End If
            ' The engine teardown, the schedule timer stop and the schedule save run only when a
            ' recording is in progress at close.
            Try
                engine.ForceStop()
            Catch
            End Try
            Try
                engine.DisposeEngine()
            Catch
            End Try

            ' === STOP E DISPOSE SCHEDULE TIMER ===
            Try
                If scheduleTimer IsNot Nothing Then
                    scheduleTimer.Stop()
                    scheduleTimer.Dispose()
                End If

                ' Schedules are persisted here, before the My.Settings.Save that follows.
                SaveSchedulesToSettings()

            Catch ex As Exception
                Log($"Errore chiusura sistema programmazioni: {ex.Message}")
            End Try
            Try
                My.Settings.Save()
            Catch
            End Try
        End If
        ' With or without a recording, the closing form leaves the shared bus.
        RemoveHandler FxLiveBus.PreviewGainsChanged, previewGainsHandler
        Try
            UnregisterGlobalHotkeys()
        Catch
        End Try
        Try
            My.Settings.Save()
        Catch
        End Try

        ' Unregister language change handler
        RemoveHandler LanguageManager.LanguageChanged, AddressOf HandleLanguageChanged

        ' === DISPOSE TRAY ICON ===
        Try
            If notifyIcon IsNot Nothing Then
                notifyIcon.Visible = False
                notifyIcon.Dispose()
            End If
        Catch
        End Try

        ' Log di chiusura e cleanup
        Logger.Info("DORRALIX Recorder chiuso", "Shutdown")
        ' Cleanup comes last so the closing Info entry above is still written.
        Logger.Cleanup()
    End Sub

End Class
