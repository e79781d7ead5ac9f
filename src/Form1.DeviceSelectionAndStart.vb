Imports System.IO
Imports System.Threading
Imports NAudio.CoreAudioApi
Imports NAudio.Wave


Partial Public Class Form1
    Inherits Form
    Implements ILanguageAware

    ' ===== VARIABILE PER GESTIONE AUTO-START =====

    ' ===== UI CONTROLS (sola dichiarazione: NON creare qui le istanze) =====

    ' ===== CONTROLLO DELLO STATO DELLA REGISTRAZIONE E GOOD PRATICHE  =====
    ' Timestamp di inizio della registrazione

    ' Traccia il momento di inizio pausa

    ' Durata totale della pausa

    ' ===== STATO UI PER BLOCCO CONFIG DURANTE REGISTRAZIONE =====
    ' Snapshot dell'ultima configurazione confermata (serve per "prev*" nei handler)

    ''' <summary>
    ''' Cancella una sessione di registrazione dal sistema
    ''' Rimuove file temp, manifest e lista
    ''' </summary>
    ''' <remarks>Chiamare solo su conferma utente!</remarks>
    Private Sub DeleteRecoverySession(session As RecoveryManager.SessionManifest)
        Try
            ' Funzione helper per eliminare file in sicurezza
            Dim safeDelete = Sub(filePath As String)
                                 For attempts As Integer = 1 To 3
                                     ' Only an IOException is retried. A missing file makes no
                                     ' wait. Any other exception leaves the lambda and reaches the
                                     ' outer Catch, which skips every later step.
                                     Try
                                         If File.Exists(filePath) Then
                                             File.Delete(filePath)
                                             Exit For
                                         End If
                                     Catch ex As IOException
                                         If attempts < 3 Then
                                             ' The wait grows with each attempt: 300 ms after the
                                             ' first failure, 600 ms after the second. The total
                                             ' wait per file is at most 900 ms before giving up.
                                             Thread.Sleep(300 * attempts)
                                         Else
                                             Logger.Warning($"Impossibile eliminare {Path.GetFileName(filePath)}: {ex.Message}", "Recovery")
                                         End If
                                     End Try
                                 Next
                             End Sub

            ' Elimina tutti i file registrati nel manifest
            safeDelete(session.TempMicPath)
            safeDelete(session.TempLoopPath)
            For Each addPath In session.AdditionalMicPaths
                safeDelete(addPath)
            Next

            ' Elimina cartella temp
            If Directory.Exists(session.TempDirectory) Then
                ' The recursive delete also removes files not listed in the manifest, such as the
                ' repaired and compensated intermediates.
                Directory.Delete(session.TempDirectory, True)
            End If

            ' Elimina manifest
            RecoveryManager.DeleteManifest(session)

            ' Pulisci lista
            RecoveryManager.CleanupRecoveryFolder()

            Logger.Info($"Sessione {session.SessionId} eliminata", "Recovery")

        Catch ex As Exception
            Logger.Error($"Errore eliminazione sessione: {ex.Message}", "Recovery")
            ' Non rilanciare - gestione silenziosa
        End Try
    End Sub

    ''' <summary>
    ''' Each group of files has its own Try, so a failure in one group does not stop the groups
    ''' after it. The full session delete always runs at the end.
    ''' </summary>
    Private Sub CleanupRecoveryFiles(session As RecoveryManager.SessionManifest)
        Try
            ' Pulizia file riparati (prefisso recovery)
            Try
                Dim repairedMic = Path.Combine(session.TempDirectory, "mic_repaired.wav")
                If File.Exists(repairedMic) Then File.Delete(repairedMic)
            Catch
                ' Gestione silenziosa volutamente - file già eliminati o non esistenti
            End Try
            Try
                Dim repairedLoop = Path.Combine(session.TempDirectory, "loop_repaired.wav")
                If File.Exists(repairedLoop) Then File.Delete(repairedLoop)
            Catch
                ' Gestione silenziosa volutamente - file già eliminati o non esistenti
            End Try

            ' Pulizia file PCM intermedi
            Try
                ' Only indices 2 through 10 are probed by name. Files with other indices are
                ' removed by the recursive folder delete in DeleteRecoverySession. One failure
                ' inside the loop skips the remaining indices.
                For i As Integer = 2 To 10
                    Dim pcmIntermediate = Path.Combine(session.TempDirectory, $"mic_add_{i}_repaired.wav")
                    If File.Exists(pcmIntermediate) Then File.Delete(pcmIntermediate)
                Next
            Catch
                ' Gestione silenziosa volutamente - file già eliminati o non esistenti
            End Try

            ' Pulizia file compensati (se presenti)
            Try
                For i As Integer = 2 To 10
                    Dim compensated = Path.Combine(session.TempDirectory, $"mic_add_{i}_compensated.wav")
                    If File.Exists(compensated) Then File.Delete(compensated)
                Next
            Catch
                ' Gestione silenziosa volutamente - file già eliminati o non esistenti
            End Try

            ' Elimina completamente la sessione già recuperata + manifest + lista
            DeleteRecoverySession(session)

        Catch ex As Exception
            Logger.Warning($"Errore pulizia file recovery: {ex.Message}", "Recovery")
            ' Non blocca il flusso - i file verranno puliti al prossimo avvio
        End Try
    End Sub

    ''' <summary>
    ''' Rileva se l'app è stata avviata automaticamente da Windows
    ''' Analizza il tempo di avvio, parametri della linea di comando e sessioni recenti
    ''' </summary>
    ''' <returns>True se l'app viene avviata automaticamente, False se avviata manualmente</returns>
    Private Function DetectIfAutoStartup() As Boolean
        ' The checks run in order, and the first positive one wins: the setting gate, boot uptime,
        ' command line, then recent system processes. Any unexpected exception counts as a manual
        ' start.
        Try
            ' Se il flag non è abilitato, non è un auto-start!
            If Not My.Settings.AutoStartWithWindows Then
                ' With auto-start disabled in settings, none of the heuristics run.
                Return False
            End If

            ' 1. Controlla il tempo di avvio dell'app (se troppo recente, è probabilmente auto-start)
            ' TickCount counts milliseconds since boot in 32 bits: read unsigned, it does not turn
            ' negative after 24.9 days.
            Dim processStartup As TimeSpan = TimeSpan.FromMilliseconds(Environment.TickCount And &HFFFFFFFFL)
            Logger.Info($"Sistema avviato da {processStartup.TotalMinutes:F1} minuti", "AutoStartDetection")

            ' Se il sistema è stato avviato solo di recente (< 15 minuti) E il flag è abilitato,
            ' è molto probabile che l'app sia stata avviata automaticamente
            If processStartup.TotalMinutes < 15 Then
                Logger.Info("Rilevato avvio recente (< 15 minuti) → probabile auto-start", "AutoStartDetection")
                Return True
            End If

            ' 2. Controlla i parametri della linea di comando per avvio automatico
            Dim args() As String = Environment.GetCommandLineArgs()
            For Each arg As String In args
                ' This is a case-insensitive substring match. Any argument containing "autostart"
                ' matches, including element 0, which is the executable path.
                If arg.ToLower().Contains("autostart") OrElse arg.ToLower().Contains("/startup") Then
                    Logger.Info("Rilevato parametro command line di auto-start", "AutoStartDetection")
                    Return True
                End If
            Next

            ' 3. Controlla se ci sono processi di sistema che indicano il boot
            Dim systemProcesses() As String = {"explorer", "taskhostw", "sihost"}
            Dim recentProcesses As Integer = 0

            Try
                ' StartTime can throw for processes of other users or sessions. The inner Try
                ' skips those processes without counting them.
                For Each proc As Process In Process.GetProcesses()
                    Try
                        ' ProcessName has no ".exe" extension, so it is compared against the bare
                        ' names in lowercase.
                        If systemProcesses.Contains(proc.ProcessName.ToLower()) Then
                            Dim timeSinceStart = DateTime.Now - proc.StartTime
                            ' Se processi di sistema sono partiti negli ultimi 10 minuti, probabile auto-start
                            If timeSinceStart.TotalMinutes < 10 Then
                                recentProcesses += 1
                                Logger.Info($"Processo {proc.ProcessName} avviato {timeSinceStart.TotalMinutes:F1} minuti fa", "AutoStartDetection")
                            End If
                        End If
                    Catch
                        ' Ignora errori di accesso ai processi
                    End Try
                Next

                ' Se diversi processi di sistema sono recenti, probabile auto-start
                If recentProcesses >= 2 Then
                    Logger.Info($"Trovati {recentProcesses} processi di sistema recenti → probabile auto-start", "AutoStartDetection")
                    Return True
                End If

            Catch ex As Exception
                Logger.Warning($"Errore controllo processi: {ex.Message}", "AutoStartDetection")
            End Try

            ' Default: avvio manuale
            Logger.Info("Nessun indicatore di auto-start rilevato → avvio manuale", "AutoStartDetection")
            Return False

        Catch ex As Exception
            Logger.Error($"Errore in DetectIfAutoStartup: {ex.Message}", "AutoStartDetection")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Whitespace-only text becomes empty after Trim, and nothing is saved. If CreateDirectory
    ''' throws, the setting keeps its old value, because the assignment comes after it.
    ''' </summary>
    Private Sub SaveFolderFromTextbox()
        Dim p As String = txtCartella.Text.Trim()
        If String.IsNullOrEmpty(p) Then Exit Sub
        Try
            If Not Directory.Exists(p) Then Directory.CreateDirectory(p)
            My.Settings.LastFolder = p
            My.Settings.Save()
        Catch
            ' Gestione silenziosa volutamente - directory già esistente o permessi insufficienti
        End Try
    End Sub


    ''' <summary>
    ''' IDs are compared case-insensitively. An empty ID or no match leaves the current selection
    ''' unchanged.
    ''' </summary>
    Private Sub SelectDeviceById(cbo As ComboBox, id As String)
        If String.IsNullOrEmpty(id) Then Exit Sub
        For i = 0 To cbo.Items.Count - 1
            Dim di = TryCast(cbo.Items(i), Form1.DeviceItem)
            If di IsNot Nothing AndAlso String.Equals(di.Id, id, StringComparison.OrdinalIgnoreCase) Then
                cbo.SelectedIndex = i
                Exit Sub
            End If
        Next
    End Sub

    ' ===== GUARDIA CENTRALIZZATA UI =====
    ''' <summary>
    ''' Ritorna True se siamo in registrazione e cambiare le impostazioni/dispositivi non è consentito.
    ''' </summary>
    Private Function IfRecordingBlockChange() As Boolean
        ' Every handler that edits configuration checks this flag. It becomes True only after
        ' engine.StartRecording has returned without throwing.
        If isRecordingUI Then
            Return True
        End If
        Return False
    End Function

    ' Handler per il bottone configurazione multi-mic
    Private Sub BtnConfigMultiMic_Click(sender As Object, e As EventArgs)
        ' Verifica blocco durante registrazione
        If isRecordingUI Then
            MessageBox.Show(Me, Localization.T("Msg_CannotConfigMultiMicDuringRec"), Localization.T("App_Title"),
                           MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            SafeSpeak(Localization.T("Say_CannotConfigDuringRec"))
            Return
        End If

        Try
            ' Ottieni l'ID del dispositivo principale per escluderlo
            Dim mainDeviceId As String = ""
            If cboMic.SelectedItem IsNot Nothing Then
                ' An item that is not a DeviceItem throws here, and the outer Catch reports it.
                mainDeviceId = CType(cboMic.SelectedItem, DeviceItem).Id
            End If

            ' Apri il form di configurazione multi-mic
            Using multiMicForm As New FormMultiMic(multiMicConfig, mainDeviceId)
                ' Configura le callback per SafeSpeak e per gli applica modifiche
                multiMicForm.SpeakAction = AddressOf SafeSpeak

                ' Callback per applicare volume immediatamente durante registrazione
                multiMicForm.ApplyChangesCallback = Sub(deviceId, gain, latency, muted)
                                                        ' Solo per modificare il volume, non la latenza (che richiede restart)
                                                        If rtMon IsNot Nothing AndAlso rtMon.IsActive Then
                                                            rtMon.UpdateAdditionalMic(deviceId, gain, latency, muted)
                                                        End If
                                                    End Sub

                ' Mostra il form
                If multiMicForm.ShowDialog(Me) = DialogResult.OK Then
                    ' Ricarica la configurazione dopo le modifiche
                    multiMicConfig.LoadFromSettings()

                    ' Aggiorna l'indicatore visivo
                    UpdateMultiMicIndicator()

                    ' Annuncia il risultato
                    If multiMicConfig.IsEnabled Then
                        Dim enabledCount As Integer = multiMicConfig.GetEnabledMicCount()
                        SafeSpeak(String.Format(Localization.T("Say_MultiMicConfigured"), enabledCount))
                    Else
                        SafeSpeak(Localization.T("Say_MultiMicDisabled"))
                    End If
                End If
            End Using

        Catch ex As Exception
            MessageBox.Show(Me, "Errore durante la configurazione multi-mic: " & ex.Message,
                           Localization.T("App_Title"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Logger.Error("Errore configurazione multi-mic: " & ex.Message, "Main")
        End Try
    End Sub


    ' ===== HANDLERS SELEZIONE DISPOSITIVI E MODALITÀ =====
    ''' <summary>
    ''' Aggiorna l'indicatore visivo dello stato del multi-mic
    ''' </summary>
    Private Sub UpdateMultiMicIndicator()
        Try
            If multiMicConfig IsNot Nothing AndAlso multiMicConfig.IsEnabled Then
                Dim count As Integer = multiMicConfig.GetEnabledMicCount()
                ' Enabled with zero enabled microphones looks the same as disabled.
                If count > 0 Then
                    ' Attivo: verde con conteggio microfoni aggiuntivi
                    lblMultiMicIndicator.ForeColor = Color.LimeGreen
                    ' Screen readers announce this name, so it carries the count too, not only the
                    ' color.
                    lblMultiMicIndicator.AccessibleName = String.Format(Localization.T("Lbl_MultiMicActive"), count)
                    btnConfigMultiMic.Text = $"+ ({count})"
                    btnConfigMultiMic.AccessibleName = String.Format(Localization.T("Btn_ConfigMultiMic_Active"), count)

                    ' Aggiorna il tooltip (sempre lo stesso componente del form)
                    Dim statusText = String.Format(Localization.T("Lbl_MultiMicActive"), count)
                    multiMicToolTip.SetToolTip(lblMultiMicIndicator, statusText)
                    multiMicToolTip.SetToolTip(btnConfigMultiMic, statusText)
                Else
                    ' Attivo ma nessun microfono aggiuntivo abilitato
                    SetMultiMicIndicatorInactive()
                End If
            Else
                ' Inattivo: grigio
                SetMultiMicIndicatorInactive()
            End If
        Catch ex As Exception
            Logger.Error("Errore aggiornamento indicatore multi-mic: " & ex.Message, "Main")
            SetMultiMicIndicatorInactive()
        End Try
    End Sub

    ''' <summary>
    ''' Imposta l'indicatore e il bottone multi-mic nello stato inattivo (grigio)
    ''' </summary>
    Private Sub SetMultiMicIndicatorInactive()
        lblMultiMicIndicator.ForeColor = Color.Gray
        lblMultiMicIndicator.AccessibleName = Localization.T("Lbl_MultiMicInactive")
        btnConfigMultiMic.Text = "+"
        btnConfigMultiMic.AccessibleName = Localization.T("Btn_ConfigMultiMic")

        ' Aggiorna il tooltip (sempre lo stesso componente del form)
        multiMicToolTip.SetToolTip(lblMultiMicIndicator, Localization.T("Lbl_MultiMicInactive"))
        multiMicToolTip.SetToolTip(btnConfigMultiMic, Localization.T("Btn_ConfigMultiMic"))
    End Sub

    ''' <summary>
    ''' Ottiene tutti i microfoni configurati per la registrazione
    ''' </summary>
    ''' <returns>Lista di tutti i dispositivi microfono da utilizzare</returns>
    Private Function GetAllRecordingMicrophones() As List(Of MMDevice)
        ' When a main microphone is selected, it is always first in the list. With none selected,
        ' the list may hold only additional microphones, or be empty.
        Dim allMics As New List(Of MMDevice)

        ' Aggiungi il microfono principale
        If cboMic.SelectedItem IsNot Nothing Then
            allMics.Add(CType(cboMic.SelectedItem, DeviceItem).Device)
        End If

        ' Aggiungi microfoni aggiuntivi se multi-mic è abilitato
        If multiMicConfig IsNot Nothing AndAlso multiMicConfig.IsEnabled Then
            Dim additionalMics As List(Of AdditionalMicConfig) = multiMicConfig.GetAdditionalMics()

            For Each micConfig In additionalMics
                If micConfig.IsEnabled Then
                    Try
                        ' Trova il dispositivo tramite ID
                        For Each device In enumerator.EnumerateAudioEndPoints(DataFlow.Capture, DeviceState.Active)
                            If device.ID = micConfig.DeviceId Then
                                allMics.Add(device)
                                Exit For
                            End If
                        Next
                    Catch ex As Exception
                        Logger.Warning($"Impossibile trovare dispositivo multi-mic: {micConfig.DeviceName}", "Main")
                    End Try
                End If
            Next
        End If

        Return allMics
    End Function

    Private Sub CboMic_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' While the combos are filled programmatically, selections are neither saved nor reverted.
        If IsInitializing Then Exit Sub

        If IfRecordingBlockChange() Then
            ' Setting the index back raises this handler again. The second pass assigns the same
            ' index, which raises no further event.
            cboMic.SelectedIndex = prevMicIndex
            Exit Sub
        End If

        ' The snapshot is updated only after the guard, so it always holds the last accepted
        ' index.
        prevMicIndex = cboMic.SelectedIndex

        If TypeOf cboMic.SelectedItem Is DeviceItem Then
            Dim di = CType(cboMic.SelectedItem, DeviceItem)
            My.Settings.LastMicId = di.Id
            My.Settings.Save()
        End If
    End Sub

    Private Sub CboInputMode_SelectedIndexChanged(sender As Object, e As EventArgs)
        If IsInitializing Then Exit Sub

        ' La combo non è bloccata in registrazione, quindi basta salvare
        ' Le modifiche diventeranno effettive al prossimo avvio della registrazione
        Dim selectedMode As String = If(cboInputMode.SelectedIndex = 1, "Stereo", "Mono")

        ' Salva immediatamente nelle impostazioni
        Try
            My.Settings.MicInputMode = selectedMode
            My.Settings.Save()
        Catch
            ' Gestione silenziosa volutamente - impostazione non valida o file corrotto
        End Try

        ' Screen reader (opzionale, informativo)
        If My.Settings.UseSR Then
            If selectedMode = "Stereo" Then
                SafeSpeak(Localization.T("Say_InputModeStereo"))
            Else
                SafeSpeak(Localization.T("Say_InputModeMono"))
            End If
        End If
    End Sub

    Private Sub CboOut_SelectedIndexChanged(sender As Object, e As EventArgs)
        If IsInitializing Then Exit Sub

        If IfRecordingBlockChange() Then
            cboOut.SelectedIndex = prevOutIndex
            Exit Sub
        End If

        prevOutIndex = cboOut.SelectedIndex

        If TypeOf cboOut.SelectedItem Is DeviceItem Then
            Dim di = CType(cboOut.SelectedItem, DeviceItem)
            My.Settings.LastOutId = di.Id
            My.Settings.Save()
        End If
    End Sub

    Private Sub OptMode_CheckedChanged(sender As Object, e As EventArgs)
        If IsInitializing Then Exit Sub

        If isRecordingUI = True Then
            ' Both radio buttons share this handler. Reverting restores the pair to the snapshot,
            ' with Separate always the opposite of Merged.
            optUnito.Checked = prevUnito
            optSeparato.Checked = Not prevUnito
            SafeSpeak(Localization.T("Say_ChangeModeBlocked"))
            Exit Sub
        End If

        ' One user change raises CheckedChanged on both buttons. Both calls write the same value.
        prevUnito = optUnito.Checked
        ' salva Merged/Separate
        My.Settings.LastMode = If(optUnito.Checked, "Merged", "Separate")
        My.Settings.Save()
    End Sub

    ' Aggiorna lo snapshot "prev*" al modello attuale (da usare solo con selezione confermata)
    Private Sub SalvaStatoAttualeComePrecedente()
        ' Call this only once the selection is accepted, after a reload or after recording starts.
        ' Otherwise a later revert would restore an unconfirmed state.
        prevMicIndex = cboMic.SelectedIndex
        prevOutIndex = cboOut.SelectedIndex
        prevFormatoIndex = cboFormato.SelectedIndex
        prevBitrateIndex = cboBitrate.SelectedIndex
        prevUnito = optUnito.Checked
    End Sub


    ' === HANDLER ROUNDTRIP =========================================================
    Private Sub BtnRicarica_Click(sender As Object, e As EventArgs)
        ' During recording the reload is ignored without any message.
        If IfRecordingBlockChange() Then Return

        ' Saved IDs are reselected after reloading. If a saved device is gone, whatever
        ' CaricaDispositivi selected stays.
        CaricaDispositivi()
        If cboMic.Items.Count > 0 Then SelectDeviceById(cboMic, My.Settings.LastMicId)
        If cboOut.Items.Count > 0 Then SelectDeviceById(cboOut, My.Settings.LastOutId)
        SalvaStatoAttualeComePrecedente()

        SafeSpeak(Localization.T("Say_DevicesReloaded"))
    End Sub

    Private Sub BtnSfoglia_Click(sender As Object, e As EventArgs)
        If IfRecordingBlockChange() Then Return

        Using dlg As New FolderBrowserDialog()
            dlg.Description = Localization.T("Msg_SelectDestFolder")
            dlg.ShowNewFolderButton = True
            ' The folder is saved as soon as OK is pressed, without waiting for validation.
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                txtCartella.Text = dlg.SelectedPath
                My.Settings.LastFolder = txtCartella.Text
                My.Settings.Save()

                ' throttle scrittura: un solo handler, anche dopo più scelte di cartella
                RemoveHandler txtCartella.Validated, folderValidatedHandler
                AddHandler txtCartella.Validated, folderValidatedHandler
            End If
        End Using

    End Sub


    Private Sub BtnAvvia_Click(sender As Object, e As EventArgs)
        Try
            ' --- Validazioni ---
            If cboMic.SelectedItem Is Nothing Then
                MessageBox.Show(Me, Localization.T("Msg_SelectMic"), Localization.T("App_Title"),
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
                cboMic.Focus()
                Exit Sub
            End If

            If cboOut.SelectedItem Is Nothing Then
                MessageBox.Show(Me, Localization.T("Msg_SelectOut"), Localization.T("App_Title"),
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
                cboOut.Focus()
                Exit Sub
            End If

            ' Here the folder must already exist. Only SaveFolderFromTextbox creates a missing
            ' folder.
            If String.IsNullOrWhiteSpace(txtCartella.Text) OrElse Not Directory.Exists(txtCartella.Text) Then
                MessageBox.Show(Me, Localization.T("Msg_SelectFolder"), Localization.T("App_Title"),
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtCartella.Focus()
                Exit Sub
            End If

            ' --- Estrai dispositivi MMDevice dagli item tipizzati
            Dim selectedMic As NAudio.CoreAudioApi.MMDevice = CType(cboMic.SelectedItem, DeviceItem).Device
            Dim loopOut As NAudio.CoreAudioApi.MMDevice = CType(cboOut.SelectedItem, DeviceItem).Device

            ' Per la registrazione utilizzo il microfono principale (selectedMic già definito)
            ' ma l'engine gestirà automaticamente anche i microfoni aggiuntivi configurati

            ' --- Parametri formato/modalità/bitrate
            Dim formatToken As String = ExtractFormatToken(cboFormato.SelectedItem.ToString())
            Dim saveModeEnum As SaveMode = If(optUnito.Checked, SaveMode.Merged, SaveMode.Separate)
            ' The bitrate is 0 when the combo is disabled or empty. A non-numeric item throws in
            ' Integer.Parse, and the general Catch reports it.
            Dim bitrateKbps As Integer = If(cboBitrate.Enabled AndAlso cboBitrate.SelectedItem IsNot Nothing,
                                           Integer.Parse(cboBitrate.SelectedItem.ToString()), 0)

            ' --- Persisti preferenze (id selezionati, cartella, formato, modalità, bitrate)
            Dim di As DeviceItem
            ' Preferences are saved before StartRecording, so they persist even if starting fails.
            di = TryCast(cboMic.SelectedItem, DeviceItem)
            If di IsNot Nothing Then My.Settings.LastMicId = di.Id

            di = TryCast(cboOut.SelectedItem, DeviceItem)
            If di IsNot Nothing Then My.Settings.LastOutId = di.Id

            My.Settings.LastFolder = txtCartella.Text
            My.Settings.LastFormat = formatToken
            If cboBitrate.Enabled AndAlso cboBitrate.SelectedItem IsNot Nothing Then
                My.Settings.LastBitrate = Integer.Parse(cboBitrate.SelectedItem.ToString())
            End If
            My.Settings.LastMode = If(optUnito.Checked, "Merged", "Separate")
            My.Settings.Save()
            ' NOTA: Il logging dei dispositivi viene gestito internamente dall'engine
            ' per evitare duplicati e garantire coerenza

            ' --- Applica gain per-file dai setting prima dell'avvio REC (micGain / loopGain)
            Try
                ' Gains must reach the engine before recording starts. If this fails, recording
                ' starts with whatever gains the engine already had.
                Dim micPct As Integer = My.Settings.RecMicGainPercent
                Dim loopPct As Integer = My.Settings.RecLoopGainPercent
                engine.SetRecordingGains(micPct, loopPct)
            Catch
                'gestione silenziosa di un errore in questo punto
            End Try
            ' --- Delegazione avvio REC all'engine
            engine.StartRecording(selectedMic, loopOut, txtCartella.Text, formatToken, saveModeEnum, bitrateKbps, AddressOf HandleEngineLog, multiMicConfig, AddressOf SafeSpeak, AddressOf OnRecordingReady, AddressOf OnRecordingDone)

            ' --- Memorizza ultimo formato/modalità per suggerimento nome
            lastFormat = cboFormato.SelectedItem.ToString()
            lastMode = If(optUnito.Checked, Localization.T("Say_LastModeMerged"), Localization.T("Say_LastModeSeparate"))

            ' entro nella registrazione se non ho sospensione durante registrazione quindi devo avere un annuncio se -prima- l'annuncio non c'è
            If My.Settings.SuspendDuringRec = False Then
                ' --- Annuncio avvio
                SafeSpeak(Localization.T("Say_RecStarted"))
            End If


            ' UI state changes only after a successful start. After any exception, the buttons and
            ' the flag stay as they were and configuration remains editable.
            isRecordingUI = True
            isAutomaticRecording = False  ' Registrazione manuale tramite UI
            UpdateTrayTooltip()

            ' Pause bookkeeping is reset for each session. Date.MinValue marks "not currently
            ' paused".
            recordingStartTime = Date.Now
            totalPausedTime = TimeSpan.Zero
            pauseStartTime = Date.MinValue

            ''avvio del suono
            PlayUiSound(My.Resources.StartRecording, False)

            ' Start stays disabled until the session ends, which prevents a second StartRecording
            ' on the same engine from the UI.
            btnAvvia.Enabled = False
            btnPausa.Enabled = True
            btnPausa.Text = Localization.T("Btn_Pausa")
            btnStop.Text = Localization.T("Btn_Stop")
            btnStop.Enabled = True

            ' --- Aggiorna snapshot "prev*" per i blocchi cliccati in registrazione
            SalvaStatoAttualeComePrecedente()

            ' --- Focus su Pause
            btnPausa.Focus()

        Catch ex As AudioDeviceException
            ' Catch blocks are tried in order, so the specific recording exceptions must stay
            ' above the generic Exception.
            MessageBox.Show(Me, $"Errore dispositivo audio ({ex.DeviceType}): {ex.Message}",
                            Localization.T("App_Title"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            SafeSpeak($"Errore dispositivo {ex.DeviceType}")
            btnAvvia.Focus()

        Catch ex As RecordingException
            MessageBox.Show(Me, $"Errore registrazione: {ex.Message}", Localization.T("App_Title"),
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            SafeSpeak("Errore registrazione")
            btnAvvia.Focus()

        Catch ex As UnauthorizedAccessException
            MessageBox.Show(Me, "Permessi insufficienti. Prova a eseguire come amministratore.", Localization.T("App_Title"),
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            SafeSpeak("Errore permessi")
            btnAvvia.Focus()

        Catch ex As Exception
            MessageBox.Show(Me, Localization.T("Msg_ErrStartRec", ex.Message), Localization.T("App_Title"),
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            SafeSpeak("Errore. " & ex.Message)
            btnAvvia.Focus()

        End Try

    End Sub


    '**************************************************
    'Gestione Pausa e Stop  - Event, richiami della logica e Timer


    ' === PAUSA / RIPRESA ============================================================
    Private Sub BtnPausa_Click(sender As Object, e As EventArgs)
        TogglePauseUI()
    End Sub


    ' Timer Suoni

    ''' <summary>
    ''' Provvede a un segnale acustico di attesa lungo il processo di salvataggio.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ProcessingBeepCallback(state As Object)
        ' The signature matches TimerCallback. Each tick blocks for 200 ms at 800 Hz, or does
        ' nothing when sounds are disabled.
        Try
            ' Controlla se i suoni sono abilitati
            If My.Settings.EnableSounds Then
                Console.Beep(800, 200)  ' Beep breve e acuto per indicare il processing
            End If
        Catch
            ' Gestione silenziosa volutamente - impostazione audio mancante
        End Try

    End Sub

End Class
