' Handles the main form's keyboard and control events. WndProc receives system-wide WM_HOTKEY
' messages and runs the action of the matching user-defined global shortcut, or else one of the
' fixed Ctrl+Alt+Shift+F9 to F12 hotkeys that RegisterGlobalHotkeys binds to this window's handle.
' ProcessCmdKey does the same for in-window shortcuts. The mute checkboxes and gain boxes push
' their values to the recording engine and, when active, the real-time monitor, then save them to
' My.Settings and announce them by speech. Menu and tray wrappers, delayed auto-start, export
' follow-up and disposal complete the form's event surface.
Imports System.Runtime.InteropServices

Imports System.IO
Imports NAudio.CoreAudioApi
Imports Microsoft.Win32


Partial Public Class Form1
    Inherits Form
    Implements ILanguageAware


    ''' <summary>
    ''' Wraps an audio endpoint for list controls: ToString returns the display name, so a combo box
    ''' shows the friendly name with an optional default-device suffix.
    ''' </summary>
    Private Class DeviceItem
        Public ReadOnly Property Id As String
        Public ReadOnly Property Name As String
        Public ReadOnly Property Device As MMDevice
        Public ReadOnly Property IsDefault As Boolean
        Private _displayName As String

        Public Sub New(dev As MMDevice)
            Me.Device = dev
            Me.Id = dev.ID
            Me.Name = dev.FriendlyName
            Me.IsDefault = False
            Me._displayName = Me.Name
        End Sub

        ''' <summary>
        ''' Writes the auto-property's backing field, because the ReadOnly IsDefault cannot be set
        ''' outside the constructor. The label is rebuilt from Name, so calling this twice does not
        ''' double the suffix. The suffix text is taken in the language active at the time of the
        ''' call.
        ''' </summary>
        Public Sub SetAsDefault()
            Me._IsDefault = True
            Me._displayName = Me.Name & " (" & Localization.T("Device_SystemDefault") & ")"
        End Sub

        Public Overrides Function ToString() As String
            Return Me._displayName
        End Function
    End Class

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' For WM_HOTKEY, WParam carries the id that was passed to RegisterHotKey. Both branches
        ' return without calling the base WndProc, so the message is fully consumed.
        If m.Msg = WM_HOTKEY Then
            Dim id As Integer = m.WParam.ToInt32()

            If shortcutManager IsNot Nothing Then
                ' User-defined global shortcuts are checked first. The first one whose action maps
                ' to this id runs, and the method returns, so the fixed-id table below is only a
                ' fallback.
                For Each kbs As KeyboardShortcut In shortcutManager.GetAllShortcuts()
                    If kbs.IsGlobal Then
                        Dim hkId As Integer = GetHotkeyIdForAction(kbs.ActionId)
                        If hkId = id Then
                            ' Trovato! Eseguiamo.
                            Select Case kbs.ActionId
                                Case "GlobalStart"
                                    ' The button's Enabled state decides whether the action is
                                    ' valid now. When it is not, the user hears why instead of
                                    ' getting silence.
                                    If btnAvvia.Enabled Then BtnAvvia_Click(btnAvvia, EventArgs.Empty) Else SafeSpeak(Localization.T("Say_RecAlreadyStarted"))
                                Case "GlobalStop"
                                    If btnStop.Enabled Then BtnStop_Click(btnStop, EventArgs.Empty) Else SafeSpeak(Localization.T("Say_NoRec"))
                                Case "GlobalPause"
                                    If btnPausa.Enabled Then TogglePauseUI() Else SafeSpeak(Localization.T("Say_CannotPause"))
                                Case "GlobalShowApp"
                                    ShowMainWindow()
                                Case "GlobalTestRecording"
                                    If btnTestRec.Enabled Then BtnTestRec_Click(btnTestRec, EventArgs.Empty) Else SafeSpeak(Localization.T("Say_TestRecUnavailable"))
                                Case "GlobalPreview"
                                    TogglePreviewUI()
                                Case "GlobalStatusReport"
                                    Call ShowStatusReport()
                                Case "GlobalAnnounceMicLevel"
                                    Call AnnounceMicLevel()
                                Case "GlobalBackgroundFile"
                                    Call OpenBackgroundFileDialog()
                                Case "GlobalMuteMic"
                                    ' Only flips the checkbox. No engine or settings call is made
                                    ' here, so the mute takes effect through whatever reacts to
                                    ' the checkbox change.
                                    chkMuteMic.Checked = Not chkMuteMic.Checked
                                Case "GlobalMuteLoop"
                                    chkMuteLoop.Checked = Not chkMuteLoop.Checked
                                Case "GlobalMuteBg"
                                    chkMuteBg.Checked = Not chkMuteBg.Checked
                                Case "GlobalOpenSettings"
                                    Call OpenSettingsDialog()
                                Case "GlobalOpenChannelStrip"
                                    Call OpenChannelStrip()
                                Case "GlobalOpenMenu"
                                    menuBtn.PerformClick()
                                Case "GlobalOpenDestination"
                                    Call OpenDestinationFolder()
                                Case "GlobalReloadDevices"
                                    BtnRicarica_Click(btnRicarica, EventArgs.Empty)
                                Case "GlobalToggleSaveMode"
                                    ToggleSaveMode()
                                Case "GlobalCycleFormat"
                                    CycleFormat()
                                Case "GlobalToggleAnnouncements"
                                    ToggleMuteAnnouncements()
                                Case "GlobalRepeatAnnouncement"
                                    RepeatLastAnnouncement()
                                Case "GlobalShowHelp"
                                    Call OpenManual(Nothing)
                                Case "GlobalExitApp"
                                    ' With minimize-to-tray enabled, this hotkey only hides the
                                    ' window. The Alt variant below always exits.
                                    If My.Settings.MinimizeToTrayOnClose Then
                                        HideToTray()
                                    Else
                                        PlayUiSound(My.Resources.ExitApp02, True)
                                        ' The flag is set before Close, so it is already true when
                                        ' the form's closing events run.
                                        isExitingFromTray = True
                                        Me.Close()
                                    End If
                                Case "GlobalExitAppAlt"
                                    PlayUiSound(My.Resources.ExitApp02, True)
                                    isExitingFromTray = True
                                    Me.Close()
                            End Select
                            Return
                        End If
                    End If
                Next
            End If

            ' This is reached only when no user-defined global shortcut claimed the id.
            Select Case id
                Case HK_START
                    If btnAvvia.Enabled Then BtnAvvia_Click(btnAvvia, EventArgs.Empty) Else SafeSpeak(Localization.T("Say_RecAlreadyStarted"))
                Case HK_STOP
                    If btnStop.Enabled Then BtnStop_Click(btnStop, EventArgs.Empty) Else SafeSpeak(Localization.T("Say_NoRec"))
                Case HK_PAUSE
                    If btnPausa.Enabled Then TogglePauseUI() Else SafeSpeak(Localization.T("Say_CannotPause"))
                Case HK_SHOW_APP
                    ShowMainWindow()
                Case HK_GLOBAL_TEST
                    If btnTestRec.Enabled Then BtnTestRec_Click(btnTestRec, EventArgs.Empty) Else SafeSpeak(Localization.T("Say_TestRecUnavailable"))
                Case HK_PREVIEW
                    TogglePreviewUI()
            End Select
            Return
        End If

        MyBase.WndProc(m)
    End Sub

    Private Function TryRegisterHotkey(ByVal id As Integer, ByVal mods As Integer, ByVal key As Keys) As Boolean
        ' MOD_NOREPEAT is always added, so holding the keys down produces one WM_HOTKEY instead of
        ' a stream. The call returns False when the combination is already registered elsewhere,
        ' for example by another program.
        Return RegisterHotKey(Me.Handle, id, mods Or MOD_NOREPEAT, CInt(key))
    End Function

    Private Sub RegisterGlobalHotkeys()
        ' Reading Me.Handle would create a handle on demand, and hotkeys bound to a temporary
        ' handle would stop arriving. Registration is therefore skipped and logged when no handle
        ' exists yet.
        If Not Me.IsHandleCreated Then
            Logger.Error("CRITICO: Handle non creato durante RegisterGlobalHotkeys!", "Hotkeys")
            Return
        End If

        Logger.Info($"Registrazione hotkey con handle valido: {Me.Handle}", "Hotkeys")

        ' Ctrl+Alt+Shift
        Dim startOk As Boolean = TryRegisterHotkey(HK_START, MOD_CONTROL Or MOD_ALT Or MOD_SHIFT, Keys.F9)
        ' Failures are spoken only when AnnounceHotkeyFailures is on. Registration continues with
        ' the next key either way, so one taken combination does not block the rest.
        If Not startOk AndAlso My.Settings.AnnounceHotkeyFailures Then SafeSpeak(Localization.T("Say_HK_RegisterFail_Start"))
        Log("Hotkey Avvia: " & If(startOk, "ok", "fail"))

        Dim stopOk As Boolean = TryRegisterHotkey(HK_STOP, MOD_CONTROL Or MOD_ALT Or MOD_SHIFT, Keys.F10)
        If Not stopOk AndAlso My.Settings.AnnounceHotkeyFailures Then SafeSpeak(Localization.T("Say_HK_RegisterFail_Stop"))
        Log("Hotkey Stop: " & If(stopOk, "ok", "fail"))

        Dim pauseOk As Boolean = TryRegisterHotkey(HK_PAUSE, MOD_CONTROL Or MOD_ALT Or MOD_SHIFT, Keys.F11)
        If Not pauseOk AndAlso My.Settings.AnnounceHotkeyFailures Then SafeSpeak(Localization.T("Say_HK_RegisterFail_Pause"))

        Dim prevOk As Boolean = TryRegisterHotkey(HK_PREVIEW, MOD_CONTROL Or MOD_ALT Or MOD_SHIFT, Keys.F12)
        If Not prevOk AndAlso My.Settings.AnnounceHotkeyFailures Then SafeSpeak(Localization.T("Say_HK_RegisterFail_Preview"))
        Log("Hotkey Preascolto: " & If(prevOk, "ok", "fail"))
    End Sub

    Private Sub UnregisterGlobalHotkeys()
        ' Each id is released in its own Try, so an exception on one does not leave the others
        ' registered.
        Try : UnregisterHotKey(Me.Handle, HK_START) : Catch : End Try
        Try : UnregisterHotKey(Me.Handle, HK_STOP) : Catch : End Try
        Try : UnregisterHotKey(Me.Handle, HK_PAUSE) : Catch : End Try
        Try : UnregisterHotKey(Me.Handle, HK_PREVIEW) : Catch : End Try
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        ' keyData packs the modifier flags and the key code together. Masking splits them so each
        ' can be compared with the shortcut's stored values. For example, Ctrl+S yields modifiers
        ' = Control and keyCode = S.
        Dim modifiers As Keys = keyData And Keys.Modifiers
        Dim keyCode As Keys = keyData And Keys.KeyCode

        ' Check internal shortcuts (non-global)
        If shortcutManager IsNot Nothing Then
            For Each s As KeyboardShortcut In shortcutManager.GetAllShortcuts()
                If Not s.IsGlobal AndAlso s.CurrentModifiers = modifiers AndAlso s.CurrentKey = keyCode Then
                    ' Only a True result ends processing. If the action reports False, later
                    ' shortcuts with the same keys are still tried, and finally the base handling
                    ' runs.
                    If ExecuteShortcutAction(s.ActionId) Then Return True
                End If
            Next
        End If

        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub ShowMainMenu()
        ' Opens the menu directly below the button, offset by its height. Selecting the first item
        ' puts keyboard focus inside the menu; an empty menu is shown with nothing selected.
        cmsMain.Show(menuBtn, New Point(0, menuBtn.Height))
        If cmsMain.Items.Count > 0 Then
            cmsMain.Items(0).Select()
        End If
    End Sub

    Private Sub PlayOpenMenuSound()
        PlayUiSound(My.Resources.OpenMenu, False)
    End Sub

    Private Sub MenuOpenSettings()
        OpenSettingsDialog()
    End Sub

    Private Sub MenuOpenChannelStrip()
        OpenChannelStrip()
    End Sub

    Private Sub MenuOpenAutoRecording()
        OpenAutoRecording()
    End Sub

    Private Sub MenuOpenScheduler()
        OpenScheduler()
    End Sub

    Private Sub MenuCheckForUpdates()
        CheckForUpdates()
    End Sub

    Private Sub MenuOpenManual()
        OpenManual(Nothing)
    End Sub

    Private Sub MenuOpenDonatePage()
        OpenDonatePage()
    End Sub

    Private Sub MenuOpenContactForm()
        OpenContactForm()
    End Sub

    Private Sub MenuShowAbout()
        ShowAboutBox()
    End Sub

    Private Sub MenuExitApp()
        ' Exits even when minimize-to-tray is enabled, matching the GlobalExitAppAlt hotkey.
        PlayUiSound(My.Resources.ExitApp02, True)
        isExitingFromTray = True
        Me.Close()
    End Sub

    Private Sub ChkMuteMic_Changed()
        ' engine and rtMon may be absent, so each is updated only if present. rtMon is also
        ' skipped unless active. The state is saved as the startup default, then announced.
        If engine IsNot Nothing Then
            engine.SetMicMute(chkMuteMic.Checked)
        End If
        If rtMon IsNot Nothing AndAlso rtMon.IsActive Then
            rtMon.SetMicMute(chkMuteMic.Checked)
        End If
        My.Settings.MuteMicDefault = chkMuteMic.Checked
        My.Settings.Save()
        SafeSpeak(If(chkMuteMic.Checked, Localization.T("Say_MicMuted"), Localization.T("Say_MicUnmuted")))
    End Sub

    Private Sub ChkMuteLoop_Changed()
        If engine IsNot Nothing Then
            engine.SetLoopMute(chkMuteLoop.Checked)
        End If
        If rtMon IsNot Nothing AndAlso rtMon.IsActive Then
            rtMon.SetLoopMute(chkMuteLoop.Checked)
        End If
        My.Settings.MuteLoopDefault = chkMuteLoop.Checked
        My.Settings.Save()
        SafeSpeak(If(chkMuteLoop.Checked, Localization.T("Say_LoopMuted"), Localization.T("Say_LoopUnmuted")))
    End Sub

    Private Sub ChkMuteBg_Changed()
        If engine IsNot Nothing Then
            engine.SetBgMute(chkMuteBg.Checked)
        End If
        If rtMon IsNot Nothing AndAlso rtMon.IsActive Then
            rtMon.SetBgMute(chkMuteBg.Checked)
        End If
        My.Settings.MuteBgDefault = chkMuteBg.Checked
        My.Settings.Save()
        SafeSpeak(If(chkMuteBg.Checked, Localization.T("Say_BgMuted"), Localization.T("Say_BgUnmuted")))
    End Sub

    Private Sub NumRecMicGain_Changed()
        ' Guards against value changes made while the form is loading, which would otherwise save
        ' and announce values the user never changed.
        If Not IsInitializing Then
            ' CInt rounds a Decimal to the nearest integer, with halves going to even: 50.5
            ' becomes 50 and 51.5 becomes 52.
            My.Settings.RecMicGainPercent = CInt(numRecMicGain.Value)
            My.Settings.Save()
            FxLiveBus.RaisePreviewGainsChanged()
            If rtMon IsNot Nothing AndAlso rtMon.IsActive Then
                ' The mute states are captured before the gain refresh and re-applied after it, so
                ' the checkbox mutes still hold if the refresh resets them.
                Dim muteMic As Boolean = chkMuteMic.Checked
                Dim muteLoop As Boolean = chkMuteLoop.Checked
                Dim muteBg As Boolean = chkMuteBg.Checked
                Try
                    rtMon.RefreshGainsFromSettings()
                Catch
                End Try
                Try
                    rtMon.SetMicMute(muteMic)
                    rtMon.SetLoopMute(muteLoop)
                    rtMon.SetBgMute(muteBg)
                Catch
                End Try
            End If
            Try
                ' Errors are swallowed here and in the next block, so a failed engine update still
                ' lets the announcement run.
                engine.SetRecordingGains(My.Settings.RecMicGainPercent, My.Settings.RecLoopGainPercent)
            Catch
            End Try
            Try
                engine.RefreshPreviewGainsFromSettings()
            Catch
            End Try
            ' Speaks unless a recording is running with SuspendDuringRec set, and only when UseSR
            ' is on. Recording with suspension on stays silent; idle with UseSR on says the new
            ' percentage.
            If Not isRecordingUI OrElse Not My.Settings.SuspendDuringRec Then
                If My.Settings.UseSR Then
                    SafeSpeak(Localization.T("Say_GainMic", My.Settings.RecMicGainPercent))
                End If
            End If
        End If
    End Sub

    Private Sub NumRecLoopGain_Changed()
        If Not IsInitializing Then
            ' Same sequence as the mic handler, but for the loop gain and its own announcement
            ' key.
            My.Settings.RecLoopGainPercent = CInt(numRecLoopGain.Value)
            My.Settings.Save()
            FxLiveBus.RaisePreviewGainsChanged()
            If rtMon IsNot Nothing AndAlso rtMon.IsActive Then
                Dim muteMic As Boolean = chkMuteMic.Checked
                Dim muteLoop As Boolean = chkMuteLoop.Checked
                Dim muteBg As Boolean = chkMuteBg.Checked
                Try
                    rtMon.RefreshGainsFromSettings()
                Catch
                End Try
                Try
                    rtMon.SetMicMute(muteMic)
                    rtMon.SetLoopMute(muteLoop)
                    rtMon.SetBgMute(muteBg)
                Catch
                End Try
            End If
            Try
                engine.SetRecordingGains(My.Settings.RecMicGainPercent, My.Settings.RecLoopGainPercent)
            Catch
            End Try
            Try
                engine.RefreshPreviewGainsFromSettings()
            Catch
            End Try
            If Not isRecordingUI OrElse Not My.Settings.SuspendDuringRec Then
                If My.Settings.UseSR Then
                    SafeSpeak(Localization.T("Say_GainLoop", My.Settings.RecLoopGainPercent))
                End If
            End If
        End If
    End Sub

    Private Sub NumRecBgGain_Changed()
        If Not IsInitializing Then
            ' Same sequence as the mic handler. On the engine, only the preview gains are
            ' refreshed; SetRecordingGains is not called with the background value.
            My.Settings.RecBgGainPercent = CInt(numRecBgGain.Value)
            My.Settings.Save()
            FxLiveBus.RaisePreviewGainsChanged()
            If rtMon IsNot Nothing AndAlso rtMon.IsActive Then
                Dim muteMic As Boolean = chkMuteMic.Checked
                Dim muteLoop As Boolean = chkMuteLoop.Checked
                Dim muteBg As Boolean = chkMuteBg.Checked
                Try
                    rtMon.RefreshGainsFromSettings()
                Catch
                End Try
                Try
                    rtMon.SetMicMute(muteMic)
                    rtMon.SetLoopMute(muteLoop)
                    rtMon.SetBgMute(muteBg)
                Catch
                End Try
            End If
            Try
                engine.RefreshPreviewGainsFromSettings()
            Catch
            End Try
            If Not isRecordingUI OrElse Not My.Settings.SuspendDuringRec Then
                If My.Settings.UseSR Then
                    SafeSpeak(Localization.T("Say_GainBg", My.Settings.RecBgGainPercent))
                End If
            End If
        End If
    End Sub

    Private Sub AutoStartRecordingDelayed()
        ' Sleeps 2000 ms on the calling thread. The start itself is marshalled with BeginInvoke,
        ' because controls and form state belong to the UI thread.
        Threading.Thread.Sleep(2000)
        Try
            ' The form may close or lose its handle during the wait, and BeginInvoke needs a live
            ' handle.
            If Me.IsHandleCreated AndAlso Not Me.IsDisposed Then
                Me.BeginInvoke(New Action(Sub()
                                              ' Re-checked when the delegate runs, so a recording
                                              ' started by hand during the delay is not started a
                                              ' second time.
                                              If Not isRecordingUI Then
                                                  BtnAvvia_Click(btnAvvia, EventArgs.Empty)
                                              End If
                                          End Sub))
            End If
        Catch ex As Exception
            Logger.Error($"Errore avvio automatico: {ex.Message}", "AutoRec")
        End Try
    End Sub

    Private Sub SaveFolderIfValid()
        ' The text is trimmed, and only an existing directory is saved. An empty or nonexistent
        ' path leaves LastFolder unchanged.
        Dim folder As String = txtCartella.Text.Trim()
        If Directory.Exists(folder) Then
            My.Settings.LastFolder = folder
            My.Settings.Save()
        End If
    End Sub

    Private Sub OnExportCompleted()
        ' The chime and the folder opening sit in separate Try blocks, so a failure in one does
        ' not stop the other.
        Try
            If My.Settings.PlayChimeOnExport Then
                Media.SystemSounds.Asterisk.Play()
            End If
        Catch
        End Try
        Try
            If My.Settings.OpenFolderAfterExport AndAlso Directory.Exists(txtCartella.Text) Then
                ' The path is wrapped in quotes so explorer.exe receives a folder with spaces as a
                ' single argument.
                Process.Start("explorer.exe", """" & txtCartella.Text & """")
            End If
        Catch
        End Try
    End Sub

    Private Sub TrayShowMainWindow()
        ShowMainWindow()
    End Sub

    Private Sub TrayOpenSettings()
        ' The window is restored first, so the dialog is not opened while the form sits hidden in
        ' the tray.
        ShowMainWindow()
        OpenSettingsDialog()
    End Sub

    Private Sub TrayExit()
        ExitApplication()
    End Sub

    Private Sub TrayToggleMainWindow()
        ToggleMainWindow()
    End Sub

    ''' <summary>
    ''' Pulire le risorse in uso.
    ''' </summary>
    ''' <param name="disposing">ha valore true se le risorse gestite devono essere eliminate, false in caso contrario.</param>
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Owned components are released only on an explicit Dispose, while the base class is
            ' always disposed through the Finally block.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

#Region "Codice generato da Progettazione Windows Form"

    ''' <summary>
    ''' Metodo necessario per il supporto della finestra di progettazione. Non modificare
    ''' il contenuto del metodo con l'editor del codice.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
        Me.AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(800, 450)
        Me.Text = "Form1"
    End Sub
#End Region

End Class
