' Runs the form's notify-area icon, its keyboard shortcuts, the per-user auto-start entry, the
' microphone and output device lists, the UI sounds and the live audio preview. Shortcut key
' presses go through Form1_KeyDown, which finds the matching action id and hands it to
' ExecuteShortcutAction; that method calls the same handlers the buttons, tray menu and checkboxes
' use. CaricaDispositivi must fill cboMic and cboOut with DeviceItem entries before a preview can
' start, because both preview paths refuse to start without a selection in each list. The rtMon
' field holds the current RealTimeMonitor and is replaced by a new instance on every start. The
' exit paths set isExitingFromTray before calling Me.Close().
Imports NAudio.CoreAudioApi

Partial Public Class Form1
    Inherits System.Windows.Forms.Form
    Implements ILanguageAware


    ' ============================================================================
    ' =================   GESTIONE TRAY ICON E VISIBILITÀ   =====================
    ' ============================================================================

#Region "Tray Icon Management"

    ' Campo privato per combinare sgancio da minimizza + avvio uscita dalla X

    ' Componenti per la tray icon

    ' Flag per evitare troppi balloon tip

    ' Stato registrazione mostrato nella UI

    '''<summary>
    ''' Inizializza la tray icon con menu contestuale e localizzazione
    ''' </summary>
    Private Sub InitializeTrayIcon()
        ' Crea menu contestuale
        trayMenu = New ContextMenuStrip()

        ' Menu item: Mostra
        miTrayShow = New ToolStripMenuItem() With {.Tag = "Tray_Show"}
        ' Items are created with no Text. The Tag holds the same key that UpdateTrayLocalization
        ' later passes to T. The click lambdas discard the sender and event arguments.
        AddHandler miTrayShow.Click, Sub(s, e) ShowMainWindow()

        ' Menu item: Impostazioni
        miTraySettings = New ToolStripMenuItem() With {.Tag = "Tray_Settings"}
        ' Opens the same dialog as the OpenSettings shortcut.
        AddHandler miTraySettings.Click, Sub(s, e) OpenSettingsDialog()

        ' Menu item: Esci
        miTrayExit = New ToolStripMenuItem() With {.Tag = "Tray_Exit"}
        ' Exit goes through ExitApplication, so the flag is set before closing. Only showing or
        ' hiding happens from the other two items.
        AddHandler miTrayExit.Click, Sub(s, e) ExitApplication()

        ' Aggiungi items
        trayMenu.Items.AddRange(New ToolStripItem() {
            miTrayShow,
            miTraySettings,
            miTrayExit
        })

        ' Crea NotifyIcon
        notifyIcon = New NotifyIcon() With {
            .Icon = SystemIcons.Application,
            .ContextMenuStrip = trayMenu,
            .Visible = True
        }

        ' Doppio click per mostrare la finestra
        AddHandler notifyIcon.DoubleClick, Sub(s, e) ToggleMainWindow()

        ' Aggiorna testo iniziale con localizzazione
        UpdateTrayLocalization()

        ' Tooltip con stato registrazione
        UpdateTrayTooltip()
    End Sub

    '''<summary>
    ''' Aggiorna tutte le stringhe della tray in base alla lingua corrente
    ''' </summary>
    Private Sub UpdateTrayLocalization()
        ' Each item is checked on its own, so the method can run before InitializeTrayIcon has
        ' created them; any item not yet created is simply skipped.
        If miTrayShow IsNot Nothing Then
            miTrayShow.Text = T("Tray_Show")
        End If
        If miTraySettings IsNot Nothing Then
            miTraySettings.Text = T("Tray_Settings")
        End If
        If miTrayExit IsNot Nothing Then
            miTrayExit.Text = T("Tray_Exit")
        End If

        ' Aggiorna anche voce di menu principale "Esci"
        If miExit IsNot Nothing Then
            ' miExit is the main menu's item, not a tray item, and is relabelled here so that both
            ' exit labels change with the language.
            miExit.Text = T("Menu_Exit")
        End If
    End Sub

    ''' <summary>
    ''' The text depends on isRecordingUI, so this must be called again each time that flag changes
    ''' or the tooltip stays stale. It does nothing before the icon exists.
    ''' </summary>
    Private Sub UpdateTrayTooltip()
        If notifyIcon Is Nothing Then Return

        If isRecordingUI Then
            notifyIcon.Text = T("Tray_Tooltip_Recording")
        Else
            notifyIcon.Text = T("Tray_Tooltip_Ready")
        End If
    End Sub

    '''<summary>
    ''' Mostra la finestra principale dalla tray
    ''' </summary>
    Private Sub ShowMainWindow()
        ' Show makes a hidden form visible, Normal undoes a minimize, and BringToFront plus
        ' Activate put it on top with focus.
        Me.Show()
        Me.WindowState = FormWindowState.Normal
        Me.BringToFront()
        Me.Activate()
    End Sub

    '''<summary>
    ''' Nasconde la finestra principale nella tray
    ''' </summary>
    Private Sub HideToTray()
        ' Only the window is hidden; the notify icon stays visible and the form keeps running.
        Me.Hide()

        ' Mostra balloon tip una sola volta
        If Not hasShownTrayMessage Then
            ' The flag is set before the attempt, so a balloon that throws is not retried on the
            ' next hide.
            hasShownTrayMessage = True
            Try
                ' 3000 is the timeout in milliseconds handed to ShowBalloonTip; both texts come
                ' from T.
                notifyIcon.ShowBalloonTip(3000, T("Tray_FirstHide_Title"),
                                          T("Tray_FirstHide_Message"), ToolTipIcon.Info)
            Catch
                ' Ignora errori se il tray non supporta balloon tips
            End Try
        End If
    End Sub

    '''<summary>
    ''' Toggle visibilità della finestra principale
    ''' </summary>
    Private Sub ToggleMainWindow()
        ' A minimized form still has Visible = True, so double-clicking the icon while the window
        ' is minimized hides it to the tray instead of restoring it.
        If Me.Visible Then
            HideToTray()
        Else
            ShowMainWindow()
        End If
    End Sub

    '''<summary>
    ''' Chiude l'applicazione
    ''' </summary>
    Private Sub ExitApplication()
        ' The tray icon is removed by Form1_FormClosing once the close goes through, so it stays
        ' when the user keeps a running recording.

        ' Imposta il flag per permettere la chiusura
        isExitingFromTray = True
        ' Close raises FormClosing before returning, so isExitingFromTray must already be set when
        ' it is called.
        Me.Close()
    End Sub

#End Region

    ' ============================================================================
    ' =================   MENU '≡' E ITEM USCITA (UI)      ======================
    ' ============================================================================

#Region "Main Menu & Extra Actions"

#End Region

    ' ============================================================================
    ' =================   GESTORE SHORTCUT DA TASTIERA   ========================
    ' ============================================================================

#Region "Keyboard Shortcut Handler"

    ' Controlli usati dalle azioni delle shortcut

    Private Function ExecuteShortcutAction(actionId As String) As Boolean
        ' Every recognised id returns True, even when the action could not run and only a spoken
        ' message was given. Only an unknown id returns False, which lets the caller keep looking.
        Select Case actionId
            Case "StartRecording"
                ' The button click handlers are called directly, which skips the button's own
                ' enabled check. The Enabled test here is therefore the only guard, and when it
                ' fails the user hears why instead.
                If btnAvvia.Enabled Then
                    BtnAvvia_Click(btnAvvia, EventArgs.Empty)
                Else
                    SafeSpeak(T("Say_RecAlreadyStarted"))
                End If
                Return True

            Case "StopRecording"
                If btnStop.Enabled Then
                    BtnStop_Click(btnStop, EventArgs.Empty)
                Else
                    SafeSpeak(T("Say_NoRec"))
                End If
                Return True

            Case "PauseResume"
                If btnPausa.Enabled Then
                    ' Pause has no click handler call; TogglePauseUI is used once the pause button
                    ' is enabled.
                    TogglePauseUI()
                Else
                    SafeSpeak(T("Say_CannotPause"))
                End If
                Return True

            Case "ShowApp"
                ShowMainWindow()
                Return True

            Case "TestRecording"
                If btnTestRec.Enabled Then
                    BtnTestRec_Click(btnTestRec, EventArgs.Empty)
                Else
                    SafeSpeak("Test registrazione non disponibile")
                End If
                Return True

            Case "TogglePreview"
                ' No gate is needed, because TogglePreviewUI itself decides whether to stop or
                ' start.
                TogglePreviewUI()
                Return True

            Case "AnnounceMicLevel"
                AnnounceMicLevel()
                Return True

            Case "BackgroundFile"
                OpenBackgroundFileDialog()
                Return True

            Case "MuteMic"
                ' The new state comes from the engine, not from the checkbox. Example: the engine
                ' reports unmuted, so muted = True, the engine is muted, the checkbox is ticked
                ' and MuteMicDefault = True is saved. With no engine the id still returns True and
                ' nothing changes.
                If engine IsNot Nothing Then
                    Dim muted As Boolean = Not engine.IsMicMuted()
                    engine.SetMicMute(muted)
                    If chkMuteMic IsNot Nothing Then chkMuteMic.Checked = muted
                    My.Settings.MuteMicDefault = muted
                    My.Settings.Save()
                End If
                Return True

            Case "MuteLoop"
                If engine IsNot Nothing Then
                    ' Same flow as MuteMic, but for the loop source and MuteLoopDefault.
                    Dim muted As Boolean = Not engine.IsLoopMuted()
                    engine.SetLoopMute(muted)
                    If chkMuteLoop IsNot Nothing Then chkMuteLoop.Checked = muted
                    My.Settings.MuteLoopDefault = muted
                    My.Settings.Save()
                End If
                Return True

            Case "MuteBg"
                ' Unlike mic and loop, this only flips the checkbox; it calls neither the engine
                ' nor My.Settings here. The checkbox's CheckedChanged handler does that and
                ' announces the new state, as it does for mic and loop.
                If chkMuteBg IsNot Nothing Then
                    chkMuteBg.Checked = Not chkMuteBg.Checked
                End If
                Return True

            Case "MicGainUp"
                ' The new value is clamped because NumericUpDown throws when Value goes past
                ' Maximum. Example: Value 9.5, Increment 1, Maximum 10 gives Min(10, 10.5) = 10.
                numRecMicGain.Value = Math.Min(numRecMicGain.Maximum, numRecMicGain.Value + numRecMicGain.Increment)
                Return True

            Case "MicGainDown"
                ' The value is clamped at Minimum in the same way, so repeated presses stop at the
                ' floor instead of throwing.
                numRecMicGain.Value = Math.Max(numRecMicGain.Minimum, numRecMicGain.Value - numRecMicGain.Increment)
                Return True

            Case "LoopGainUp"
                ' Same clamped step as the mic gain, applied to the loop control; the background
                ' pair below works the same way.
                numRecLoopGain.Value = Math.Min(numRecLoopGain.Maximum, numRecLoopGain.Value + numRecLoopGain.Increment)
                Return True

            Case "LoopGainDown"
                numRecLoopGain.Value = Math.Max(numRecLoopGain.Minimum, numRecLoopGain.Value - numRecLoopGain.Increment)
                Return True

            Case "BgGainUp"
                numRecBgGain.Value = Math.Min(numRecBgGain.Maximum, numRecBgGain.Value + numRecBgGain.Increment)
                Return True

            Case "BgGainDown"
                numRecBgGain.Value = Math.Max(numRecBgGain.Minimum, numRecBgGain.Value - numRecBgGain.Increment)
                Return True

            Case "OpenSettings"
                OpenSettingsDialog()
                Return True

            Case "OpenChannelStrip"
                OpenChannelStrip()
                Return True

            Case "OpenMenu"
                ' PerformClick runs menuBtn's Click handlers as if the user had clicked it.
                menuBtn.PerformClick()
                Return True

            Case "StatusReport"
                ShowStatusReport()
                Return True

            Case "OpenDestination"
                OpenDestinationFolder()
                Return True

            Case "ReloadDevices"
                ' Reuses the reload button's handler; unlike start and stop, there is no Enabled
                ' check here.
                BtnRicarica_Click(btnRicarica, EventArgs.Empty)
                Return True

            Case "ToggleSaveMode"
                ToggleSaveMode()
                Return True

            Case "CycleFormat"
                CycleFormat()
                Return True

            Case "ToggleAnnouncements"
                ToggleMuteAnnouncements()
                Return True

            Case "RepeatAnnouncement"
                RepeatLastAnnouncement()
                Return True

            Case "ShowHelp"
                OpenManual(Nothing)
                Return True


            Case "ExitApp"
                ' With MinimizeToTrayOnClose set, this shortcut only hides the window; ExitAppAlt
                ' below always closes. The sound is played with sync True, so playback finishes
                ' before Close runs.
                If My.Settings.MinimizeToTrayOnClose Then
                    HideToTray()
                Else
                    PlayUiSound(My.Resources.ExitApp02, True)
                    isExitingFromTray = True
                    Me.Close()
                End If
                Return True


            Case "ExitAppAlt"
                ' Always exits, whatever MinimizeToTrayOnClose is set to, with the same blocking
                ' exit sound.
                PlayUiSound(My.Resources.ExitApp02, True)
                isExitingFromTray = True
                Me.Close()
                Return True


            Case Else
                ' Returning False makes Form1_KeyDown go on to the next shortcut and then to the
                ' F1 check.
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Only non-global shortcuts are matched here, and both the modifiers and the key must be
    ''' equal. Example: Ctrl+Shift+R does not match an entry for Ctrl+R, because e.Modifiers also
    ''' contains Shift. The first entry whose action is recognised wins, and the handler returns at
    ''' once.
    ''' </summary>
    Private Sub Form1_KeyDown(sender As Object, e As KeyEventArgs)
        If shortcutManager IsNot Nothing Then
            For Each shortcut In shortcutManager.GetAllShortcuts()
                If Not shortcut.IsGlobal AndAlso
               shortcut.CurrentModifiers = e.Modifiers AndAlso
               shortcut.CurrentKey = e.KeyCode Then

                    If ExecuteShortcutAction(shortcut.ActionId) Then
                        e.Handled = True
                        Return
                    End If
                End If
            Next
        End If

        ' F1 is reached only when no shortcut took the key or there is no shortcutManager. A
        ' recognised shortcut bound to F1 with no modifiers therefore runs instead of the manual.
        If e.KeyCode = Keys.F1 Then
            OpenManual(Nothing)
            e.Handled = True
        End If
    End Sub

#End Region

    ' ============================================================================
    '                AVVIO AUTOMATICO APPLICAZIONI E PROGRAMMI DIVERSI
    ' ============================================================================
#Region "AutoRun Handler"

    ''' <summary>
    ''' Does nothing unless AutoStartWithWindows is set. Otherwise it looks for a .lnk file with a
    ''' fixed name in the per-user Startup folder and logs a warning when the file is absent. Any
    ''' exception is logged and not thrown.
    ''' </summary>
    Private Sub CheckAndUpdateAutoStartPath()
        Try
            ' 1) se non è attivo l'avvio automatico, non c'è nulla da fare
            If Not My.Settings.AutoStartWithWindows Then Exit Sub

            ' 2) bypass dell'attuale implementazione basata su registro:
            '    invece di leggere Microsoft.Win32.Registry, controlliamo
            '    se esiste il LNK nella cartella Startup.
            Dim startupDir As String =
            Environment.GetFolderPath(Environment.SpecialFolder.Startup)
            Dim lnkPath As String =
            IO.Path.Combine(startupDir, "DORRALIX Recorder.lnk")

            If Not IO.File.Exists(lnkPath) Then
                Logger.Warning("Auto-start abilitato ma collegamento mancante, ricreo...", "Startup")
            End If
        Catch ex As Exception
            Logger.Error($"Errore controllo auto-start: {ex.Message}", "Startup")
        End Try
    End Sub

    ''' <summary>
    ''' The HKCU Run key is opened writable and the fixed value name is set, replacing any earlier
    ''' value. The executable path is wrapped in quotes so that a path with spaces is read as one
    ''' command. When the key cannot be opened, nothing is written and nothing is logged.
    ''' </summary>
    Private Sub EnableAutoStart()
        Try
            ' Sovrascrive il valore se esiste
            Using key As Microsoft.Win32.RegistryKey =
              Microsoft.Win32.Registry.CurrentUser.OpenSubKey(
                "SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
                If key IsNot Nothing Then
                    key.SetValue("DORRALIX Recorder", """" & Application.ExecutablePath & """")
                End If
            End Using
        Catch ex As Exception
            Log("Errore abilitazione auto-start: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the same Run value as EnableAutoStart, read-only. A missing key, a missing value and
    ''' any error all return an empty string, so callers cannot tell these cases apart. Trim removes
    ''' only the quote characters at either end, undoing the wrapping that EnableAutoStart adds.
    ''' </summary>
    Private Function GetAutoStartPathFromRegistry() As String
        Try
            Using key As Microsoft.Win32.RegistryKey =
                  Microsoft.Win32.Registry.CurrentUser.OpenSubKey(
                      "SOFTWARE\Microsoft\Windows\CurrentVersion\Run", False)
                If key IsNot Nothing Then
                    Dim v = key.GetValue("DORRALIX Recorder", Nothing)
                    If v IsNot Nothing Then
                        ' Rimuove eventuali virgolette
                        Return v.ToString().Trim(""""c)
                    End If
                End If
            End Using
        Catch
            ' Ignora tutti gli errori di lettura registry
        End Try
        Return ""
    End Function

#End Region

    ' ============================================================================
    ' =================   PULSANTI DI GAIN, LETTURA LIVELLO... =================
    ' ============================================================================

#Region "Gain Button Handlers & Level Reading"

    Private Sub OpenChannelStrip()
        ' Using disposes the dialog once the modal ShowDialog call, owned by this form, returns.
        Using dlg As New FormChannelStrip()
            dlg.ShowDialog(Me)
        End Using
    End Sub

#End Region

    ' ============================================================================
    ' =================   CARICAMENTO DISPOSITIVI AUDIO  =========================
    ' ============================================================================


#Region "Device Loading"


    ''' <summary>
    ''' BeginInit is paired with an EndInit in Finally, so EndInit runs even when enumeration
    ''' throws. The enumerator is created once, kept in a field and reused on every reload.
    ''' </summary>
    Private Sub CaricaDispositivi()
        Try
            BeginInit()

            ' Inizializza enumerator una sola volta
            If enumerator Is Nothing Then
                enumerator = New MMDeviceEnumerator()
            End If

            ' Ottieni device di default per identificarli nella lista
            Dim defaultMic As MMDevice = Nothing
            Dim defaultOut As MMDevice = Nothing

            Try
                ' If the first call throws, both defaults stay Nothing; if only the second throws,
                ' only defaultOut does. The lists are still filled, just without a default marked.
                defaultMic = enumerator.GetDefaultAudioEndpoint(DataFlow.Capture, Role.Multimedia)
                defaultOut = enumerator.GetDefaultAudioEndpoint(DataFlow.Render, Role.Multimedia)
            Catch
            End Try

            ' === MICROFONI (INGRESSI) ===
            cboMic.Items.Clear()
            ' Only Active endpoints are listed, so disabled or unplugged devices are left out. The
            ' default is found by comparing IDs, not object identity.
            For Each dev As MMDevice In enumerator.EnumerateAudioEndPoints(DataFlow.Capture, DeviceState.Active)
                Dim item As New DeviceItem(dev)
                If defaultMic IsNot Nothing AndAlso dev.ID = defaultMic.ID Then
                    item.SetAsDefault()
                End If
                cboMic.Items.Add(item)
            Next

            ' Seleziona il primo microfono (scelto tramite Strumenti)
            If cboMic.Items.Count > 0 Then
                ' The microphone list always selects index 0, even when the system default sits
                ' lower in the list; only the output list looks for the default.
                cboMic.SelectedIndex = 0
            End If

            ' === USCITE (DESTINAZIONE) ===
            cboOut.Items.Clear()
            For Each dev As MMDevice In enumerator.EnumerateAudioEndPoints(DataFlow.Render, DeviceState.Active)
                Dim item As New DeviceItem(dev)
                If defaultOut IsNot Nothing AndAlso dev.ID = defaultOut.ID Then
                    item.SetAsDefault()
                End If
                cboOut.Items.Add(item)
            Next

            ' Seleziona l'uscita di default del sistema; in fallback il primo elemento
            If cboOut.Items.Count > 0 Then
                ' Example: with three outputs and the default at index 2, the loop sets defIdx =
                ' 2. If none is marked default, defIdx stays -1 and the first item is selected.
                Dim defIdx As Integer = -1
                For i = 0 To cboOut.Items.Count - 1
                    If DirectCast(cboOut.Items(i), DeviceItem).IsDefault Then
                        defIdx = i
                        Exit For
                    End If
                Next
                cboOut.SelectedIndex = If(defIdx >= 0, defIdx, 0)
            End If
        Catch ex As Exception
            ' A failure part-way leaves whatever items were already added; it is only logged.
            Logger.Error("Errore caricamento dispositivi: " & ex.Message, "Main")
        Finally
            EndInit()
        End Try
    End Sub

#End Region

    ' ============================================================================
    ' =================   Handler input Loopback        ==========================
    ' ============================================================================
#Region "Input Handler"


#End Region


    ' ============================================================================
    '                 GESTIONE PLAY E PAUSE DEI FILE WAV DISPOSITIVO
    ' ============================================================================

#Region "Accessibility Sound Handlers"

    ''' <summary>
    ''' Does nothing when EnableSounds is off. With sync True, WaitToComplete blocks the calling
    ''' thread until the sound ends, which the exit paths rely on. Playback errors are swallowed.
    ''' </summary>
    Private Sub PlayUiSound(wav As IO.UnmanagedMemoryStream, Optional sync As Boolean = False)
        If Not My.Settings.EnableSounds Then Return
        Try
            My.Computer.Audio.Play(wav,
            If(sync, AudioPlayMode.WaitToComplete, AudioPlayMode.Background))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Same EnableSounds gate, but for a delegate that plays its own sound; a Nothing delegate does
    ''' nothing, and exceptions are swallowed.
    ''' </summary>
    Private Sub PlayUiChime(chime As System.Action)
        If Not My.Settings.EnableSounds Then Return
        Try
            chime?.Invoke()
        Catch
        End Try
    End Sub


#End Region

    ' ============================================================================
    '                 LOGGING
    ' ============================================================================

    Private Sub Log(message As String)
        ' Sends the message to Logger.Info under the "Main" category; EnableAutoStart logs through
        ' here, while the other methods call Logger directly.
        Logger.Info(message, "Main")
    End Sub

    ' ============================================================================
    '                 TOGGLE PREVIEW AUDIO (MONITORAGGIO IN TEMPO REALE)
    ' ============================================================================
#Region "Preview Audio"

    ''' <summary>
    ''' The stop branch comes first: an active rtMon is stopped whatever its mode, and the field
    ''' keeps the stopped instance until the next start replaces it. Starting requires a selection
    ''' in both lists, even though the output device itself comes from
    ''' GetMonitorOutputDeviceOrFallback.
    ''' </summary>
    Private Sub TogglePreviewUI()

        Try
            ' Se sta già facendo preview -> ferma (in any modalità)
            If rtMon IsNot Nothing AndAlso rtMon.IsActive Then
                rtMon.StopMonitor()
                SafeSpeak(T("Say_PreviewOff"))
                NotifySettingsPreviewState(False)
                Exit Sub
            End If

            ' Prerequisiti
            If cboMic.SelectedItem Is Nothing OrElse cboOut.SelectedItem Is Nothing Then
                MessageBox.Show(
                Me,
                T("Msg_SelectMicOutBeforePreview"),
                T("App_Title"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning
            )
                Exit Sub
            End If

            ' DirectCast relies on cboMic holding only DeviceItem entries, which CaricaDispositivi
            ' ensures.
            Dim micDev As MMDevice = DirectCast(cboMic.SelectedItem, DeviceItem).Device
            ' Monitora sempre sull'uscita scelta negli Strumenti (cboOut)
            ' In fallback usa il default corrente di sistema
            Dim outDev As MMDevice = GetMonitorOutputDeviceOrFallback()
            If outDev Is Nothing Then
                MessageBox.Show(
                Me,
                T("Msg_NoValidOutPreview"),
                T("App_Title"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning
            )
                Exit Sub
            End If

            ' Percorso facoltativo del BG
            Dim bgPath As String = Nothing
            Try
                ' A failure reading the setting, a blank path and a path to a file that no longer
                ' exists all end as Nothing, which means no background track.
                bgPath = My.Settings.BgFilePath
            Catch
                bgPath = Nothing
            End Try
            If String.IsNullOrWhiteSpace(bgPath) OrElse Not IO.File.Exists(bgPath) Then bgPath = Nothing

            ' Avvia un nuovo RealTimeMonitor
            rtMon = New RealTimeMonitor()
            ' Each start builds a new monitor with the saved latency and multiMicConfig. The level
            ' callback set next runs on the audio thread, so it only posts ShowLevels to the UI
            ' thread with BeginInvoke, which does not wait.
            rtMon.StartMonitor(micDev, outDev, bgPath, My.Settings.PreviewLatencyMs, multiMicConfig)
            ' Callback per UI: aggiorna slider Volume Microfono e Volume Loop in Preview
            rtMon.SetLevelCallback(Sub(micDb As Single?, loopDb As Single?)
                                       ' Chiamata da thread audio: marshalla sul UI thread
                                       Me.BeginInvoke(New Action(Sub() ShowLevels(micDb, loopDb)))
                                   End Sub)

            ' Gain iniziali dalle impostazioni
            rtMon.RefreshGainsFromSettings()

            ' Mute iniziali dai checkbox
            Try
                ' Mutes are copied from the checkboxes after the start; if that throws, the error
                ' is swallowed and the preview still runs and is announced as on.
                rtMon.SetMicMute(chkMuteMic.Checked)
                rtMon.SetLoopMute(chkMuteLoop.Checked)
                rtMon.SetBgMute(chkMuteBg.Checked)
            Catch
            End Try

            ' Reached only when the start did not throw; any earlier exception goes to the catch
            ' and shows ex.Message in an error box.
            SafeSpeak(T("Say_PreviewOn"))
            NotifySettingsPreviewState(True)

        Catch ex As Exception
            MessageBox.Show(
            Me,
            T("Msg_ErrPreview", ex.Message),
            T("App_Title"),
            MessageBoxButtons.OK,
            MessageBoxIcon.Error
        )
        End Try
    End Sub

    ' Avvia anteprima con dispositivi correnti della UI (mic + out)
    Public Sub StartPreviewWithCurrentDevices()
        ' Unlike TogglePreviewUI, this needs an engine that is not recording, never stops a
        ' running preview and returns silently when one is already active.
        If engine Is Nothing Then Exit Sub
        If engine.IsRecording Then
            MessageBox.Show(
            Me,
            T("Msg_CannotStartPreviewWhileRec"),
            T("App_Title"),
            MessageBoxButtons.OK,
            MessageBoxIcon.Information
        )
            Exit Sub
        End If

        ' Se è già attivo, non ri-avviare
        If rtMon IsNot Nothing AndAlso rtMon.IsActive Then
            Exit Sub
        End If

        ' Valida selezioni UI correnti
        If cboMic.SelectedItem Is Nothing OrElse cboOut.SelectedItem Is Nothing Then
            MessageBox.Show(
            Me,
            T("Msg_SelectMicOutBeforePreview"),
            T("App_Title"),
            MessageBoxButtons.OK,
            MessageBoxIcon.Warning
        )
            Exit Sub
        End If

        ' Validation and device lookup happen outside the Try here, so an exception at this point
        ' reaches the caller instead of the error box.
        Dim micDev As MMDevice = DirectCast(cboMic.SelectedItem, DeviceItem).Device
        ' Monitora sempre sull'uscita scelta negli Strumenti (cboOut)
        Dim outDev As MMDevice = GetMonitorOutputDeviceOrFallback()
        If outDev Is Nothing Then
            MessageBox.Show(
            Me,
            T("Msg_NoValidOutPreview"),
            T("App_Title"),
            MessageBoxButtons.OK,
            MessageBoxIcon.Warning
        )
            Exit Sub
        End If

        Try
            Dim bgPath As String = Nothing
            Try
                bgPath = My.Settings.BgFilePath
            Catch
                bgPath = Nothing
            End Try
            If String.IsNullOrWhiteSpace(bgPath) OrElse Not IO.File.Exists(bgPath) Then
                bgPath = Nothing
            End If

            rtMon = New RealTimeMonitor()
            ' Gains are taken from the on-screen controls through RefreshRealTimeMonitorGains,
            ' while TogglePreviewUI loads them from the saved settings.
            rtMon.StartMonitor(micDev, outDev, bgPath, My.Settings.PreviewLatencyMs, multiMicConfig)
            ' Aggiorna i gain secondo i valori delle manopole (nav preciso)
            RefreshRealTimeMonitorGains()

            ' Applica mute correnti dalla UI
            Try
                rtMon.SetMicMute(chkMuteMic.Checked)
                rtMon.SetLoopMute(chkMuteLoop.Checked)
                rtMon.SetBgMute(chkMuteBg.Checked)
            Catch
            End Try

            SafeSpeak(T("Say_PreviewOn"))
            ' Both start paths end the same way: the spoken confirmation, then the settings
            ' notification with True.
            NotifySettingsPreviewState(True)
        Catch ex As Exception
            MessageBox.Show(
            Me,
            T("Msg_ErrStartPreview", ex.Message),
            T("App_Title"),
            MessageBoxButtons.OK,
            MessageBoxIcon.Error
        )
        End Try
    End Sub

#End Region

End Class
