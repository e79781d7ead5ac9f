Imports System.ComponentModel
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders

Partial Public Class Form1
    Inherits Form

    Implements ILanguageAware

#Region "SCHEDULE SYSTEM"

    ' SISTEMA DI PROGRAMMAZIONE REGISTRAZIONI

    Private Sub RepopulateRuntimeUiForLocalization()

        ' The selection is captured as a token before the combo is refilled with translated text,
        ' then restored by that token. With nothing selected, WAV is assumed.
        Dim selectedFormatToken As String =
        ExtractFormatToken(If(cboFormato.SelectedItem?.ToString(), "WAV"))

        formatsList = Localization.
        T("Formats_List").
        Split("|"c)

        PopolaFormati()

        SelezionaFormatoPerToken(selectedFormatToken)

        PopulateInputModeCombo()

        ' Bitrate choices follow the format, so they are rebuilt only after the format has been
        ' reselected.
        If cboFormato.SelectedItem IsNot Nothing Then
            PopolaBitratePer(cboFormato.SelectedItem.ToString())
        End If

        ' Device ids are read before CaricaDispositivi reloads the combos, so the same devices are
        ' reselected by Id. The saved LastMicId and LastOutId are used only when nothing was
        ' selected.
        Dim selectedMicId As String = ""
        Dim selectedOutId As String = ""

        If cboMic.SelectedItem IsNot Nothing Then
            selectedMicId = DirectCast(cboMic.SelectedItem, DeviceItem).Id
        End If

        If cboOut.SelectedItem IsNot Nothing Then
            selectedOutId = DirectCast(cboOut.SelectedItem, DeviceItem).Id
        End If

        CaricaDispositivi()

        If Not String.IsNullOrEmpty(selectedMicId) Then
            SelectDeviceById(cboMic, selectedMicId)

        ElseIf cboMic.Items.Count > 0 AndAlso
       Not String.IsNullOrEmpty(My.Settings.LastMicId) Then
            SelectDeviceById(cboMic, My.Settings.LastMicId)
        End If

        If Not String.IsNullOrEmpty(selectedOutId) Then
            SelectDeviceById(cboOut, selectedOutId)

        ElseIf cboOut.Items.Count > 0 AndAlso
           Not String.IsNullOrEmpty(My.Settings.LastOutId) Then
            SelectDeviceById(cboOut, My.Settings.LastOutId)
        End If

        'Update menu
        menuBtn.Text = Localization.T("Menu_ButtonText")
        miPrefs.Text = Localization.T("Menu_Preferences")
        miChannelStrip.Text = Localization.T("Menu_ChannelStrip")
        miAutoRecording.Text = Localization.T("Menu_AutoRecording")
        miHelp.Text = Localization.T("Menu_Help")
        miDonate.Text = Localization.T("Menu_Donate")
        miCheckUpdates.Text = Localization.T("Menu_CheckUpdates")
        miAbout.Text = Localization.T("Menu_About")

        AssignRuntimeControlTagsMain()

        If numRecMicGain IsNot Nothing Then
            numRecMicGain.AccessibleName = Localization.T("AccName_Main_Num_RecMicGain")
        End If

        If numRecLoopGain IsNot Nothing Then
            numRecLoopGain.AccessibleName = Localization.T("AccName_Main_Num_RecLoopGain")
        End If

        If numRecBgGain IsNot Nothing Then
            numRecBgGain.AccessibleName = Localization.T("AccName_Main_Num_RecBgGain")
        End If

    End Sub

    ' Apre la pagina di donazione configurata negli Impostazioni dell'app (My.Settings.DonateUrl).
    ' Se non è impostata, mostra un messaggio informativo.
    Private Sub OpenDonatePage()
        Try
            Dim donateUrl As String = ""
            ' A failure reading the setting is treated the same as no URL configured.
            Try
                donateUrl = If(My.Settings.DonateUrl, "").Trim()
            Catch
                donateUrl = ""
            End Try

            If String.IsNullOrWhiteSpace(donateUrl) Then
                ' Info: non e' configurata
                MessageBox.Show(Me, Localization.T("Msg_DonateNotConfigured"), Localization.T("App_Title"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Process.Start(New ProcessStartInfo(donateUrl) With {.UseShellExecute = True})
            SafeSpeak(Localization.T("Say_DonateOpened"))
        Catch ex As Exception
            MessageBox.Show(Me, Localization.T("Msg_CannotOpenDonate", ex.Message), Localization.T("App_Title"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Public Sub RefreshLocalizationAfterLanguageChange()
        OnLanguageChanged()
    End Sub

    ''' <summary> Assegna Tag leggeri per il runtime dei controlli runtime creati in Form1. Non tocca i controlli del Designer. </summary>
    Private Sub AssignRuntimeControlTagsMain()
        ' A Tag is only set when it is empty, so repeated language changes keep any existing Tag.
        If cboMic IsNot Nothing AndAlso cboMic.Tag Is Nothing Then cboMic.Tag = "Cbo_Mic"
        If cboOut IsNot Nothing AndAlso cboOut.Tag Is Nothing Then cboOut.Tag = "Cbo_Out"
        If cboFormato IsNot Nothing AndAlso cboFormato.Tag Is Nothing Then cboFormato.Tag = "Cbo_Formato"
        If cboBitrate IsNot Nothing AndAlso cboBitrate.Tag Is Nothing Then cboBitrate.Tag = "Cbo_Bitrate"
        If chkMuteMic IsNot Nothing AndAlso chkMuteMic.Tag Is Nothing Then chkMuteMic.Tag = "Chk_MuteMic"
        If chkMuteLoop IsNot Nothing AndAlso chkMuteLoop.Tag Is Nothing Then chkMuteLoop.Tag = "Chk_MuteLoop"
        If chkMuteBg IsNot Nothing AndAlso chkMuteBg.Tag Is Nothing Then chkMuteBg.Tag = "Chk_MuteBg"
        If numRecMicGain IsNot Nothing AndAlso numRecMicGain.Tag Is Nothing Then numRecMicGain.Tag = "Main_Num_RecMicGain"
        If numRecLoopGain IsNot Nothing AndAlso numRecLoopGain.Tag Is Nothing Then numRecLoopGain.Tag = "Main_Num_RecLoopGain"
        If numRecBgGain IsNot Nothing AndAlso numRecBgGain.Tag Is Nothing Then numRecBgGain.Tag = "Main_Num_RecBgGain"
        If txtCartella IsNot Nothing AndAlso txtCartella.Tag Is Nothing Then txtCartella.Tag = "Txt_DestFolder"
    End Sub

    ''' <summary>
    ''' Inizializza il sistema di programmazioni
    ''' </summary>
    Private Sub InitializeScheduleSystem()
        ' Schedules are loaded before the timer starts so the first tick sees them.
        LoadSchedulesFromSettings()

        ' This WinForms Timer ticks on the UI thread, so CheckSchedules and the button handlers
        ' never touch schedules at the same time. At 500 ms, the 2-second start window gets
        ' several ticks.
        scheduleTimer = New Timer()
        scheduleTimer.Interval = 500
        AddHandler scheduleTimer.Tick, AddressOf CheckSchedules
        scheduleTimer.Start()
    End Sub

    ''' <summary>
    ''' Controlla periodicamente le programmazioni
    ''' </summary>
    Private Sub CheckSchedules(sender As Object, e As EventArgs)
        Static lastTriggeredSchedules As New HashSet(Of String)
        Static lastTriggeredRecurring As New HashSet(Of String)
        Static lastDayCheck As DateTime = DateTime.MinValue
        Dim now = DateTime.Now

        ' Pulisce il registro ogni ora
        If (now - lastDayCheck).TotalHours >= 1 Then
            lastTriggeredSchedules.Clear()
            lastTriggeredRecurring.Clear()
            lastDayCheck = now
        End If

        ' This iterates over a copy because the loop removes single schedules from the list.
        ' Removing from the live list inside For Each would throw.
        For Each s In schedules.ToList()
            If Not s.IsEnabled Then Continue For

            ' Per programmazioni singole, controlla se sono già state eseguite
            If Not s.IsRecurring AndAlso s.HasBeenExecuted Then
                Continue For
            End If

            ' Programmazioni singole scadute da più di 5 minuti: rimuovile
            If Not s.IsRecurring AndAlso s.StartTime < now.AddMinutes(-5) Then
                schedules.Remove(s)
                Log($"Programmazione singola scaduta rimossa: {s.Name}")
                SaveSchedulesToSettings()
                Continue For
            End If

            ' Controlla se la prossima esecuzione è ora (con tolleranza di 1 minuto)
            Dim nextExecution = s.GetNextExecution(now.AddMinutes(-1))
            If nextExecution.HasValue Then
                Dim timeToExecution = nextExecution.Value - now
                Dim secondsToExecution = timeToExecution.TotalSeconds
                ' The key is the name, an underscore and a 14-digit timestamp.
                ' CleanupExpiredSkippedSchedules reads only the part after the last underscore, so
                ' names that contain underscores still parse.
                Dim executionKey = $"{s.Name}_{nextExecution.Value:yyyyMMddHHmmss}"

                ' CONTROLLO: Programmazione già saltata in questa sessione
                If skippedSchedulesThisSession.Contains(executionKey) Then
                    Continue For ' Salta questa programmazione
                End If

                ' PRIMA: Gestione avviso 5 minuti
                If isRecordingUI AndAlso Not isAutomaticRecording AndAlso secondsToExecution >= 290 AndAlso secondsToExecution <= 310 Then
                    ' Detto una volta per esecuzione, non a ogni tick del timer
                    If lastTriggeredSchedules.Add(executionKey) Then SafeSpeak(Localization.T("Schedule_EarlyWarning", s.Name))
                    ' DOPO: Gestione avvio programmato (2 secondi tolleranza)
                ElseIf secondsToExecution >= -2 AndAlso secondsToExecution <= 0 AndAlso
                   Not lastTriggeredRecurring.Contains(executionKey) AndAlso
                   Not skippedSchedulesThisSession.Contains(executionKey) Then

                    ' The key is recorded before the conflict check and before starting. A later
                    ' tick in the same window, or a start that throws, therefore cannot retrigger
                    ' this run.
                    lastTriggeredRecurring.Add(executionKey)
                    ' Se c'è conflitto con una registrazione in corso, salta la programmazione
                    If isRecordingUI Then

                        ' Se la programmazione è singola, rimuovila subito
                        If Not s.IsRecurring Then
                            schedules.Remove(s)
                            Log($"Programmazione singola {s.Name} rimossa - conflitto con registrazione in corso")
                            SaveSchedulesToSettings()
                            If isAutomaticRecording Then
                                SafeSpeak(Localization.T("Schedule_AutoSkipped", s.Name))
                            Else
                                SafeSpeak(Localization.T("Schedule_Skipped", s.Name))
                            End If
                        Else
                            ' Per programmazioni ricorrenti, salta questa esecuzione
                            skippedSchedulesThisSession.Add(executionKey)

                            ' Salva nei settings
                            My.Settings.SkippedSchedules = String.Join("|", skippedSchedulesThisSession)
                            My.Settings.Save()

                            SafeSpeak(Localization.T("Schedule_AutoSkipped", s.Name))
                        End If
                    Else
                        ' Se non c'è conflitto, avvia normalmente
                        TriggerScheduledRecording(s)
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Pulisce le programmazioni saltate scadute (vecchie di più di 3 ore)
    ''' </summary>
    Private Sub CleanupExpiredSkippedSchedules()
        Dim now = DateTime.Now
        Dim keysToRemove As New List(Of String)

        For Each skippedKey In skippedSchedulesThisSession.ToList()
            Try
                ' Estrai la data dalla chiave (formato: "NomeProgrammazione_20250911122100")
                Dim parts = skippedKey.Split("_"c)
                If parts.Length >= 2 Then
                    Dim dateTimePart = parts(parts.Length - 1) ' Ultima parte è la data
                    ' A key whose last part is not a valid timestamp fails TryParseExact and is
                    ' kept. Only keys that throw in the Catch are dropped without a date.
                    If DateTime.TryParseExact(dateTimePart, "yyyyMMddHHmmss", Nothing, DateTimeStyles.None, Nothing) Then
                        Dim scheduleTime = DateTime.ParseExact(dateTimePart, "yyyyMMddHHmmss", Nothing)

                        ' Se la programmazione è vecchia di più di 3 ore, rimuovila
                        If (now - scheduleTime).TotalHours > 3 Then
                            keysToRemove.Add(skippedKey)
                        End If
                    End If
                End If
            Catch
                ' In caso di errore di parsing, rimuovi la chiave problematica
                keysToRemove.Add(skippedKey)
            End Try
        Next

        ' Rimuovi le chiavi scadute
        For Each keyToRemove In keysToRemove
            skippedSchedulesThisSession.Remove(keyToRemove)
        Next

        ' Log se abbiamo rimosso qualcosa
        If keysToRemove.Count > 0 Then
            Log($"Pulite {keysToRemove.Count} programmazioni saltate scadute")
        End If
    End Sub

    ''' <summary>
    ''' Mostra dialog semplice per conflitti programmazione (SOLO 2 BOTTONI)
    ''' </summary>
    Private Function ShowSimpleConflictDialog(schedule As ScheduleItem) As DialogResult
        Try
            Using dialogForm As New Form()
                ' The timer is declared before the lambdas so all four handlers stop and dispose
                ' the same instance.
                Dim countdownTimer As Timer
                dialogForm.Text = Localization.T("SimpleConflict_Title")
                dialogForm.Size = New Size(480, 180) ' Finestra più piccola
                dialogForm.StartPosition = FormStartPosition.CenterParent
                dialogForm.FormBorderStyle = FormBorderStyle.FixedDialog
                dialogForm.MaximizeBox = False
                dialogForm.MinimizeBox = False
                dialogForm.TopMost = True

                ' Messaggio principale semplificato
                Dim lblMessage As New Label()
                lblMessage.Text = Localization.T("SimpleConflict_Message", schedule.Name)
                lblMessage.Left = 20
                lblMessage.Top = 20
                lblMessage.Width = 440
                lblMessage.Height = 60
                lblMessage.Font = New Font(Me.Font.FontFamily, 10)
                Dim lblCountdown As New Label()
                ' The 30 shown here must match countdownSeconds below, or the first tick will jump
                ' the displayed number.
                lblCountdown.Text = Localization.T("SimpleConflict_Countdown", 30)
                lblCountdown.Left = 20
                lblCountdown.Top = 80
                lblCountdown.Width = 200
                lblCountdown.AutoSize = True
                lblCountdown.Font = New Font(Me.Font.FontFamily, 9, FontStyle.Italic)

                ' Solo 2 bottoni
                Dim btnStopAndStart As New Button()
                btnStopAndStart.Text = Localization.T("SimpleConflict_StopAndStart")
                btnStopAndStart.Left = 50
                btnStopAndStart.Top = 100
                btnStopAndStart.Width = 150
                btnStopAndStart.Height = 35
                btnStopAndStart.DialogResult = DialogResult.Yes

                Dim btnSkip As New Button()
                btnSkip.Text = Localization.T("SimpleConflict_Skip")
                btnSkip.Left = 280
                btnSkip.Top = 100
                btnSkip.Width = 100
                btnSkip.Height = 35
                btnSkip.DialogResult = DialogResult.No

                dialogForm.Controls.AddRange({lblMessage, btnStopAndStart, btnSkip, lblCountdown})

                ' Auto-skip dopo 30 secondi e aggiorna countdown ogni secondo
                Dim countdownSeconds As Integer = 30
                countdownTimer = New Timer()
                countdownTimer.Interval = 1000

                AddHandler btnStopAndStart.Click, Sub()
                                                      countdownTimer.Stop()
                                                      countdownTimer.Dispose()
                                                      dialogForm.DialogResult = DialogResult.Yes
                                                      dialogForm.Close()
                                                  End Sub

                AddHandler btnSkip.Click, Sub()
                                              countdownTimer.Stop()
                                              countdownTimer.Dispose()
                                              dialogForm.DialogResult = DialogResult.No
                                              dialogForm.Close()
                                          End Sub

                AddHandler countdownTimer.Tick, Sub()
                                                    countdownSeconds -= 1
                                                    lblCountdown.Text = Localization.T("SimpleConflict_Countdown", countdownSeconds)

                                                    If countdownSeconds <= 0 Then
                                                        countdownTimer.Stop()
                                                        countdownTimer.Dispose()
                                                        dialogForm.DialogResult = DialogResult.No
                                                        dialogForm.Close()
                                                    End If
                                                End Sub

                countdownTimer.Start()

                ' playSound ad apertura finestra
                PlayUiSound(My.Resources.StartAppSoft, False)

                ' GESTISCI LA CHIUSURA MANUALE: se l'utente chiude la finestra = SKIP
                AddHandler dialogForm.FormClosed, Sub(s, e2)
                                                      countdownTimer.Stop()
                                                      countdownTimer.Dispose()

                                                      ' Se la finestra viene chiusa senza che sia stato premuto un bottone,
                                                      ' DialogResult sarà DialogResult.None, forziamo No (skip)
                                                      If dialogForm.DialogResult = DialogResult.None Then
                                                          dialogForm.DialogResult = DialogResult.No
                                                      End If
                                                  End Sub
                Return dialogForm.ShowDialog(Me)
            End Using

        Catch ex As Exception
            Log("Errore dialog conflitto: " & ex.Message)
            ' In caso di errore, assume che voglia interrompere e sovrascrivere
            Return DialogResult.Yes
        End Try
    End Function

    ''' <summary>
    ''' Interrompe la registrazione manuale e avvia quella programmata
    ''' </summary>
    Private Sub StopManualAndStartScheduled(schedule As ScheduleItem)
        Try

            ' Ferma registrazione manuale se attiva
            If isRecordingUI AndAlso btnStop.Enabled Then

                BtnStop_Click(btnStop, EventArgs.Empty)

                ' Aspetta 2 secondi che si fermi
                System.Threading.Thread.Sleep(2000)
            End If

            ' Avvia registrazione programmata
            TriggerScheduledRecording(schedule)

            SafeSpeak(Localization.T("Schedule_ManualStopped", schedule.Name))

        Catch ex As Exception
            Log("Errore switch registrazione: " & ex.Message)
            SafeSpeak(Localization.T("Schedule_SwitchError", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Avvia una registrazione programmata
    ''' </summary>
    Private Sub TriggerScheduledRecording(schedule As ScheduleItem)
        Try
            ' Se già in registrazione, salta o ferma la registrazione corrente
            If isRecordingUI AndAlso btnStop.Enabled Then


                ' Se l'avviso conflitti è abilitato, skip automatico
                If My.Settings.EnableScheduleConflictWarnings Then
                    Log($"Conflitto non gestito per programmazione: {schedule.Name}")
                    Return
                Else
                    ' Ferma la registrazione corrente
                    BtnStop_Click(btnStop, EventArgs.Empty)
                    System.Threading.Thread.Sleep(2000)
                End If
            End If

            ' Avvia registrazione
            SafeSpeak(Localization.T("Say_ScheduledRecordingStarting", schedule.Name))

            ' Avvia la registrazione programmata
            If btnAvvia.Enabled Then
                BtnAvvia_Click(btnAvvia, EventArgs.Empty)

                ' Traccia che è una registrazione automatica
                isAutomaticRecording = True


                ' Gestione differenziata per programmazioni singole vs ricorrenti
                If Not schedule.IsRecurring Then
                    ' Programmazione singola: rimuovila subito dalla lista e dai settings
                    schedules.Remove(schedule)
                    Log($"Programmazione singola {schedule.Name} rimossa dopo esecuzione")
                Else
                    ' Programmazione ricorrente: aggiorna il timestamp dell'ultima esecuzione
                    ' senza disattivarla (rimarrà abilitata per la prossima ricorrenza)
                    schedule.LastExecutionTime = DateTime.Now
                    Log($"Programmazione ricorrente {schedule.Name} eseguita, prossima ricorrenza programmata")
                End If

                ' Salva le modifiche
                SaveSchedulesToSettings()

                ' Timer per fermare la registrazione dopo la durata specificata: solo questa,
                ' riconosciuta dall'ora di avvio che BtnAvvia_Click ha appena segnato
                Dim startedAt As Date = recordingStartTime
                Dim stopTimer As New Timer()
                ' Interval is in milliseconds, so 90 minutes gives 90 * 60 * 1000 = 5,400,000. The
                ' Integer product overflows above 35791 minutes, and 0 or less is rejected by
                ' Timer. Either exception lands in the Catch after recording has started and the
                ' schedule has been saved.
                stopTimer.Interval = schedule.DurationMinutes * 60 * 1000
                AddHandler stopTimer.Tick,
                    Sub(s, e3)
                        ' Se il timer è già fermo o disposed, esce subito
                        If stopTimer Is Nothing OrElse stopTimer.Enabled = False Then Return
                        If btnStop Is Nothing OrElse Not btnStop.IsHandleCreated Then Return

                        ' NON fermare un'altra registrazione (es. avviata dopo un fermo manuale di questa)
                        If btnStop.Enabled AndAlso recordingStartTime = startedAt Then
                            BtnStop_Click(btnStop, EventArgs.Empty)
                            ' Resetta il flag di registrazione automatica quando si ferma
                            isAutomaticRecording = False
                        End If

                        ' Stopping on the first tick makes this a one-shot timer.
                        stopTimer.Stop()
                        stopTimer.Dispose()
                    End Sub
                stopTimer.Start()
            End If

        Catch ex As Exception
            SafeSpeak(Localization.T("Say_ScheduledRecordingError", ex.Message))
            Log($"Errore registrazione programmata {schedule.Name}: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Carica le programmazioni dalle impostazioni
    ''' </summary>
    Private Sub LoadSchedulesFromSettings()
        ' schedules must already be created, since it is cleared here and not created.
        schedules.Clear()

        ' Schedules are stored in ten fixed slots, Schedule1 to Schedule10. Empty or unreadable
        ' slots are skipped, and the remaining ones keep their slot order.
        For i As Integer = 1 To 10
            Try
                Dim scheduleStr = My.Settings($"Schedule{i}")?.ToString()

                If Not String.IsNullOrEmpty(scheduleStr) Then
                    Dim schedule = ScheduleItem.FromSettingsString(scheduleStr)
                    If schedule IsNot Nothing Then
                        schedules.Add(schedule)
                    End If
                End If
            Catch
                ' Ignora errori di caricamento
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Salva le programmazioni nelle impostazioni
    ''' </summary>
    Private Sub SaveSchedulesToSettings()
        For i As Integer = 1 To 10
            Try
                ' List order maps onto slots 1 to 10 and unused slots are blanked. Any schedule
                ' beyond the tenth is not written.
                If i <= schedules.Count Then
                    My.Settings($"Schedule{i}") = schedules(i - 1).ToSettingsString()
                Else
                    ' Cancella programmazioni vuote
                    My.Settings($"Schedule{i}") = ""
                End If
            Catch
                ' Ignora errori di salvataggio
            End Try
        Next

        My.Settings.Save()
    End Sub

#End Region

End Class
