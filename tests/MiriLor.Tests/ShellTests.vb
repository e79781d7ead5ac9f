Imports System.IO
Imports System.Reflection
Imports System.Text

''' <summary>
''' Main-window shell: menu, tray, keyboard shortcuts and their editor, global hotkeys, spoken
''' announcements, contact form, donate, about and exit. Each test drives the program's own
''' handlers; windows that open meanwhile are answered from a timer on the UI thread, and the
''' "[speech]" lines of the speech stand-in are read from the console.
''' </summary>
Public Class ShellTests
    Inherits ProgramTest

    ''' <summary>
    ''' Reflection needs both private and protected instance members here, such as OnKeyDown,
    ''' OnDoubleClick, WndProc and the hotkey-id lookups, so public-only binding flags would return
    ''' Nothing for them.
    ''' </summary>
    Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance
    ''' <summary>
    ''' Captured when the test instance is built, before any Opener call edits PATH, so Dispose can
    ''' restore it and later tests do not find this test's scripts on PATH.
    ''' </summary>
    Private ReadOnly oldPath As String = Environment.GetEnvironmentVariable("PATH")

    ''' <summary>
    ''' Each test starts with speech on, the startup announcement on and an empty donate address, so
    ''' the donate item shows its not-configured box unless a test sets an address; Save persists
    ''' these before NewForm reads them.
    ''' </summary>
    Public Sub New()
        settings.UseSR = True
        settings.AnnounceStartup = True
        settings.DonateUrl = ""
        settings.Save()
    End Sub

    Public Overrides Sub Dispose()
        ' PATH is restored first, so a failing base Dispose cannot leave the opener folder on PATH
        ' for later tests.
        Environment.SetEnvironmentVariable("PATH", oldPath)
        MyBase.Dispose()
    End Sub

    ' ---------------------------------------------------------------- jobs

    <Fact>
    Public Sub MenuOpensFromButtonAndShiftF10AndEachItemReachesItsWindow()
        Dim form = NewForm()
        Dim menuBtn = Field(Of Button)(form, "menuBtn")
        Dim cms = Field(Of ContextMenuStrip)(form, "cmsMain")

        ' Opening from the button must also select the first item, so a keyboard user lands inside
        ' the menu.
        menuBtn.PerformClick()
        Pump(200)
        Assert.True(cms.Visible)
        Assert.True(cms.Items(0).Selected)
        cms.Close()
        ' OnKeyDown is protected, so Shift+F10 is delivered by reflection; Call is needed because
        ' a VB statement cannot begin with a GetType expression.
        Call GetType(Button).GetMethod("OnKeyDown", Flags).Invoke(menuBtn, {New KeyEventArgs(Keys.Shift Or Keys.F10)})
        Pump(200)
        Assert.True(cms.Visible)
        cms.Close()

        ' Maps each menu item to the windows it opened, joined by commas: message boxes as "box:"
        ' plus their text, other forms by type name, so an item that opens two windows would fail
        ' its equality check.
        Dim opened As New Dictionary(Of String, String)
        For Each item In {"miPrefs", "miChannelStrip", "miAutoRecording", "miScheduler", "miHelp", "miDonate", "miContact"}
            Dim mi = Field(Of ToolStripMenuItem)(form, item)
            Dim seen = Answering(Sub() mi.PerformClick())
            opened(item) = String.Join(",", seen.Select(Function(f) If(IsBox(f), "box:" & BoxText(f), f.GetType().Name)))
        Next
        Assert.Equal("FormSettings", opened("miPrefs"))
        Assert.Equal("FormChannelStrip", opened("miChannelStrip"))
        Assert.Equal("FormAutoRecording", opened("miAutoRecording"))
        Assert.Equal("FormScheduler", opened("miScheduler"))
        Assert.Equal("FormHelp", opened("miHelp"))
        ' With the empty donate address set in the constructor, the donate item only reports that
        ' donating is not configured.
        Assert.Equal("box:" & Localization.T("Msg_DonateNotConfigured"), opened("miDonate"))
        Assert.Equal("FormContact", opened("miContact"))

        Field(Of ToolStripMenuItem)(form, "miExit").PerformClick()
        Pump(300)
        ' Exit may either dispose the form or just hide it, so both outcomes pass.
        Assert.True(form.IsDisposed OrElse Not form.Visible)
    End Sub

    <Fact>
    Public Sub TrayHidesOnCloseShowsAgainOpensSettingsExitsAndStartsHidden()
        ' With this setting, closing the window hides it to the tray, so the form is still alive
        ' afterwards and can be shown again.
        settings.MinimizeToTrayOnClose = True
        Dim form = NewForm()
        Dim icon = Field(Of NotifyIcon)(form, "notifyIcon")
        Assert.Equal(Localization.T("Tray_Tooltip_Ready"), icon.Text)

        form.Close()
        Pump(300)
        Assert.False(form.IsDisposed)
        Assert.False(form.Visible)
        Field(Of ToolStripMenuItem)(form, "miTrayShow").PerformClick()
        Pump(300)
        Assert.True(form.Visible)
        form.Close()
        Pump(300)
        Assert.False(form.Visible)
        ' NotifyIcon.OnDoubleClick is protected; invoking it stands in for a user double-clicking
        ' the tray icon.
        icon.GetType().GetMethod("OnDoubleClick", Flags).Invoke(icon, {EventArgs.Empty})
        Pump(300)
        Assert.True(form.Visible)

        ' CloseIt answers the settings window, so exactly one FormSettings must appear.
        Dim seen = Answering(Sub() Field(Of ToolStripMenuItem)(form, "miTraySettings").PerformClick(), AddressOf CloseIt)
        Assert.Equal({"FormSettings"}, seen.Select(Function(f) f.GetType().Name).ToArray())

        ' UpdateTrayTooltip reads only the isRecordingUI flag, so the recording tooltip is checked
        ' without starting the engine; the flag is then cleared and the tooltip refreshed so the
        ' exit below does not see a recording.
        SetField(form, "isRecordingUI", True)
        Run(form, "UpdateTrayTooltip")
        Assert.Equal(Localization.T("Tray_Tooltip_Recording"), icon.Text)
        SetField(form, "isRecordingUI", False)
        Run(form, "UpdateTrayTooltip")

        Field(Of ToolStripMenuItem)(form, "miTrayExit").PerformClick()
        Pump(300)
        Assert.True(form.IsDisposed OrElse Not form.Visible)
        Assert.False(icon.Visible)
        Finish(form)

        ' Second part: a hidden start must still run the form's load, proven through the log, but
        ' must not speak the ready message.
        settings.StartInTrayOnManualStartup = True
        ClearSpeech()
        ' Counts the startup lines in the log next to the test binaries; comparing before and
        ' after shows that exactly one more load happened.
        Dim loads = Function() File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MiriLor.log")).Count(Function(l) l.Contains("DORRALIX Recorder avviato"))
        Dim before = loads()
        Dim hidden = NewForm()
        Pump(500)
        Assert.False(hidden.Visible)
        Assert.Equal(before + 1, loads())
        Assert.Equal(0, SpokenCount("Say_Ready"))
        Finish(hidden)
    End Sub

    <Fact>
    Public Sub EveryLocalShortcutRunsItsAction()
        Dim form = NewForm()
        Dim mgr = KeyboardShortcutManager.Instance
        ' Recording shortcuts would start or stop the engine and exit shortcuts would close the
        ' form, so they are left out; exit is pressed once at the end with Ctrl+Q.
        Dim skipped = {"StartRecording", "StopRecording", "PauseResume", "TestRecording", "ExitApp", "ExitAppAlt"}
        Dim notHandled As New List(Of String)
        For Each s In mgr.GetAllShortcuts().Where(Function(x) Not x.IsGlobal AndAlso Not skipped.Contains(x.ActionId))
            Dim handled As Boolean
            ' Answering closes any window the shortcut opens, so the loop is never blocked by a
            ' modal dialog.
            Answering(Sub() handled = Press(form, s.CurrentModifiers Or s.CurrentKey))
            ' Closing the main menu after each press keeps a shortcut that opened it from
            ' swallowing the next key.
            Field(Of ContextMenuStrip)(form, "cmsMain").Close()
            If Not handled Then notHandled.Add(s.ActionId)
        Next
        Assert.Empty(notHandled)
        Pump(500)
        ' Each shortcut ran exactly once, so the mute toggle ends checked and the mode shortcut
        ' leaves optSeparato selected.
        Assert.True(Field(Of CheckBox)(form, "chkMuteMic").Checked)
        Assert.True(Field(Of RadioButton)(form, "optSeparato").Checked)
        Assert.True(Press(form, Keys.Control Or Keys.Q))
        Pump(300)
        Assert.True(form.IsDisposed OrElse Not form.Visible)
    End Sub

    <Fact>
    Public Sub ShortcutEditorCapturesConflictTakesOverResetsAndCustomShortcutWorksAfterRestart()
        Dim mgr = KeyboardShortcutManager.Instance
        Using dlg As New FormSettings()
            dlg.Show()
            Pump(300)
            Dim keptOpen As Boolean = False
            Dim conflictShown As Boolean = False
            Dim boxes = 0
            ' The editor acts on the selected row, so StatusReport is selected before Edit is
            ' pressed.
            Run(dlg, "SelectShortcutByActionId", "StatusReport")
            Answering(Sub() Run(dlg, "BtnEditShortcut_Click", Nothing, EventArgs.Empty),
                      Sub(f)
                          If TypeOf f Is EditShortcutDialog Then
                              ' BeginInvoke defers the key capture until the dialog's modal loop
                              ' is running; calling it earlier would act on a dialog not yet
                              ' shown.
                              f.BeginInvoke(Sub()
                                                ' Ctrl+R already belongs to StartRecording, so the
                                                ' conflict label should appear.
                                                Capture(f, Keys.Control Or Keys.R)
                                                conflictShown = Field(Of Label)(f, "lblConflict").Visible
                                                ' The first OK raises a box answered No, so the
                                                ' dialog must stay open with no result; the second
                                                ' OK raises a box answered Yes and takes the key
                                                ' over.
                                                Field(Of Button)(f, "btnOK").PerformClick()
                                                keptOpen = f.Visible AndAlso f.DialogResult = DialogResult.None
                                                Field(Of Button)(f, "btnOK").PerformClick()
                                            End Sub)
                          ElseIf IsBox(f) Then
                              boxes += 1
                              ' boxes counts the message boxes seen, so the first is refused and
                              ' every later one accepted.
                              f.DialogResult = If(boxes = 1, DialogResult.No, DialogResult.Yes)
                          End If
                      End Sub)
            Assert.True(conflictShown)
            Assert.True(keptOpen)
            ' The takeover moves R to StatusReport and leaves StartRecording with no key.
            Assert.Equal(Keys.R, mgr.GetShortcut("StatusReport").CurrentKey)
            Assert.Equal(Keys.None, mgr.GetShortcut("StartRecording").CurrentKey)

            ' Resetting one shortcut only restores its own default (I) and does not hand R back to
            ' StartRecording; only reset-all does.
            Answering(Sub() Run(dlg, "BtnResetShortcut_Click", Nothing, EventArgs.Empty), Sub(f) f.DialogResult = DialogResult.Yes)
            Assert.Equal(Keys.I, mgr.GetShortcut("StatusReport").CurrentKey)
            Assert.Equal(Keys.None, mgr.GetShortcut("StartRecording").CurrentKey)
            Answering(Sub() Run(dlg, "BtnResetAllShortcuts_Click", Nothing, EventArgs.Empty), Sub(f) f.DialogResult = DialogResult.Yes)
            Assert.Equal(Keys.R, mgr.GetShortcut("StartRecording").CurrentKey)

            Run(dlg, "SelectShortcutByActionId", "StatusReport")
            ' Ctrl+J is free, so no box appears and the custom key is saved through the editor.
            Answering(Sub() Run(dlg, "BtnEditShortcut_Click", Nothing, EventArgs.Empty),
                      Sub(f)
                          If TypeOf f Is EditShortcutDialog Then
                              f.BeginInvoke(Sub()
                                                Capture(f, Keys.Control Or Keys.J)
                                                Field(Of Button)(f, "btnOK").PerformClick()
                                            End Sub)
                          End If
                      End Sub)
            dlg.Close()
        End Using
        ' A fresh MySettings instance reads what was persisted, not the test's in-memory settings
        ' object.
        Assert.Contains("ActionId=""StatusReport""", New MiriLor.My.MySettings().CustomKeyboardShortcuts)

        ' A new start begins from the defaults and reads the saved shortcut back.
        mgr.ResetAllShortcuts()
        Dim form = NewForm()
        ClearSpeech()
        Assert.True(Press(form, Keys.Control Or Keys.J))
        Pump(500)
        ' The status report is spoken exactly once and begins with the ready status text.
        Assert.Equal(1, SpokenLines().Where(Function(l) l.StartsWith(Localization.T("Status_Ready"))).Count())
    End Sub

    <Fact>
    Public Sub GlobalHotkeysNotRegisteredLeaveStartupAndSchedulesAndHotkeyMessagesRunTheirAction()
        ' One enabled pending schedule in the pipe-separated format that Schedule1 is read from.
        settings.Schedule1 = "Radio|2031-05-04 09:30|30|True|PENDING|"
        Dim form = NewForm()
        ' Registration is refused here: the start goes on to the schedules.
        Assert.Single(Field(Of List(Of ScheduleItem))(form, "schedules"))
        ' Refused hotkey registration must not abort startup: the schedule is loaded and its timer
        ' runs.
        Assert.True(Field(Of System.Windows.Forms.Timer)(form, "scheduleTimer").Enabled)

        ' Hotkey delivers a WM_HOTKEY message to the form as Windows would when the key is
        ' pressed.
        Hotkey(form, IdOf("GlobalMuteMic", form))
        Pump(400)
        Assert.True(Field(Of CheckBox)(form, "chkMuteMic").Checked)
        form.Hide()
        Hotkey(form, IdOf("GlobalShowApp", form))
        Pump(300)
        Assert.True(form.Visible)
    End Sub

    <Fact>
    Public Sub AnnouncementsAreSpokenOnceAndFollowVerbositySuspensionMuteAndRepeat()
        ' Set to the verbosity level that lets the engine-log announcements below be spoken.
        settings.Verbosity = "Dettagliata"
        Dim form = NewForm()
        Pump(400)
        Assert.Equal(1, SpokenCount("Say_Ready"))

        ' The same clip message twice must be spoken once; the loopback silence start is spoken
        ' once.
        Run(form, "HandleEngineLog", "Attenzione: CLIP microfono.")
        Run(form, "HandleEngineLog", "Attenzione: CLIP microfono.")
        Run(form, "HandleEngineLog", "Silenzio prolungato loopback.")
        ' At this verbosity the loopback silence-end message is not spoken.
        settings.Verbosity = "Essenziale"
        Run(form, "HandleEngineLog", "Fine silenzio loopback.")
        settings.Verbosity = "Dettagliata"
        settings.SuspendDuringRec = True
        ' With SuspendDuringRec on and the recording flag set, the loopback clip-end message is
        ' kept silent.
        SetField(form, "isRecordingUI", True)
        Run(form, "HandleEngineLog", "Clip loopback terminato.")
        SetField(form, "isRecordingUI", False)
        Pump(400)
        Assert.Equal(1, SpokenCount("Say_ClipMicOn"))
        Assert.Equal(1, SpokenCount("Say_SilenceLoopOn"))
        Assert.Equal(0, SpokenCount("Say_SilenceLoopOff"))
        Assert.Equal(0, SpokenCount("Say_ClipLoopOff"))

        ' Voice off is announced, the loopback mute made while voice is off is not, voice on is
        ' announced, and Ctrl+Shift+V repeats that last message, giving two.
        Press(form, Keys.Control Or Keys.Shift Or Keys.M)
        Press(form, Keys.Control Or Keys.D2)
        Press(form, Keys.Control Or Keys.Shift Or Keys.M)
        Press(form, Keys.Control Or Keys.Shift Or Keys.V)
        Pump(500)
        Assert.Equal(1, SpokenCount("Say_VoiceOff"))
        Assert.Equal(0, SpokenCount("Say_LoopMuted"))
        Assert.Equal(2, SpokenCount("Say_VoiceOn"))
        ' The voice toggles leave the persisted UseSR setting on.
        Assert.True(settings.UseSR)
    End Sub

    <Fact>
    Public Sub ContactFormRefusesEmptyMessageNeedsPrivacyAndSendsTheMailtoAddress()
        Using frm As New FormContact()
            frm.Show()
            Pump(200)
            Dim message = Field(Of TextBox)(frm, "txtMessage")
            Dim privacy = Field(Of CheckBox)(frm, "chkPrivacy")
            Dim category = Field(Of ComboBox)(frm, "cboCategory")
            Dim send = Field(Of Button)(frm, "btnSend")

            ' An empty message is marked in pink and the form stays open.
            send.PerformClick()
            Assert.Equal(Color.LightPink, message.BackColor)
            Assert.True(frm.Visible)
            message.Text = "Stop muto"
            ' With a message but no privacy consent, the privacy box is marked instead.
            send.PerformClick()
            Assert.Equal(Color.LightPink, privacy.BackColor)
            Assert.True(frm.Visible)

            Field(Of TextBox)(frm, "txtName").Text = "Anna"
            ' With system info off and no email entered, the body holds only category, name, the
            ' no-email line and the message, as built below.
            Field(Of CheckBox)(frm, "chkSystemInfo").Checked = False
            category.SelectedIndex = 0
            privacy.Checked = True
            Dim body As New StringBuilder()
            body.AppendLine("Categoria: " & Localization.T("Contact_Cat_Bug"))
            body.AppendLine("Nome: Anna")
            body.AppendLine("Email: Non specificata")
            body.AppendLine()
            body.AppendLine("Messaggio:")
            body.AppendLine("Stop muto")
            ' Subject and body are escaped separately, so the address must match this exact
            ' string.
            Dim mailto = "mailto:support@contact.example?subject=" & Uri.EscapeDataString("DORRALIX Recorder - " & Localization.T("Contact_Cat_Bug")) &
                         "&body=" & Uri.EscapeDataString(body.ToString())
            ' Handed to the desktop: under Mono the shell start runs a program of that name on PATH.
            Dim marker = Opener(mailto)
            send.PerformClick()
            ' The send hands the address to the shell asynchronously, so the test waits up to
            ' three seconds for the marker.
            Pump(3000, Function() File.Exists(marker))
            Assert.True(File.Exists(marker))
            ' A successful hand-over closes the form with OK.
            Assert.Equal(DialogResult.OK, frm.DialogResult)
        End Using
    End Sub

    <Fact>
    Public Sub DonateOpensTheUrlAndAboutShowsTheVersion()
        settings.DonateUrl = "https://donate.example/mirilor"
        ' The marker appears only if the shell start receives exactly this address.
        Dim marker = Opener(settings.DonateUrl)
        Dim form = NewForm()
        Field(Of ToolStripMenuItem)(form, "miDonate").PerformClick()
        Pump(3000, Function() File.Exists(marker))
        Assert.True(File.Exists(marker))
        Pump(300)
        ' A successful open is announced once.
        Assert.Equal(1, SpokenCount("Say_DonateOpened"))

        Dim about = Answering(Sub() Field(Of ToolStripMenuItem)(form, "miAbout").PerformClick()).Single()
        Assert.Equal(Localization.T("About_Title"), about.Text)
        Dim v = FileVersionInfo.GetVersionInfo(GetType(Form1).Assembly.Location)
        ' The version shown is major.minor.build of the program assembly's file version.
        Assert.Equal(Localization.T("About_Body", v.FileMajorPart & "." & v.FileMinorPart & "." & v.FileBuildPart), BoxText(about))
    End Sub

    ' ------------------------------------------------- rules and branches the jobs rest on

    <Fact>
    Public Sub FixedShortcutIsNotStoredAndSavedDataCannotMoveIt()
        Dim mgr = KeyboardShortcutManager.Instance
        ' ExitAppAlt is fixed: a changed key is not written by SaveToSettings.
        mgr.GetShortcut("ExitAppAlt").CurrentKey = Keys.F5
        mgr.SaveToSettings()
        Assert.DoesNotContain("ExitAppAlt", New MiriLor.My.MySettings().CustomKeyboardShortcuts)
        mgr.GetShortcut("ExitAppAlt").ResetToDefault()
        ' 116 is the Keys.F5 value; saved data naming the fixed shortcut must be ignored on load,
        ' so it stays at F4.
        settings.CustomKeyboardShortcuts = "<CustomShortcuts><Shortcut ActionId=""ExitAppAlt"" Modifiers=""0"" Key=""116"" /></CustomShortcuts>"
        mgr.LoadFromSettings()
        Assert.Equal(Keys.F4, mgr.GetShortcut("ExitAppAlt").CurrentKey)
    End Sub

    <Fact>
    Public Sub EveryGlobalShortcutIsRegisteredUnderTheIdTheWindowDispatches()
        Dim form = NewForm()
        Dim mgr = KeyboardShortcutManager.Instance
        Dim ids As New HashSet(Of Integer)
        For Each s In mgr.GetAllShortcuts().Where(Function(x) x.IsGlobal)
            ' GetHotkeyId is private, so it is called by reflection; each id must be positive,
            ' match the id the form dispatches, and be unique.
            Dim registered = CInt(GetType(KeyboardShortcutManager).GetMethod("GetHotkeyId", Flags).Invoke(mgr, {s.ActionId}))
            Assert.True(registered > 0, s.ActionId)
            Assert.Equal(registered, IdOf(s.ActionId, form))
            Assert.True(ids.Add(registered), s.ActionId)
        Next
    End Sub

    <Fact>
    Public Sub ToggledSettingsAreAnnouncedOnceWhateverTheirCheckboxHandlerSays()
        Dim form = NewForm()
        Pump(300)
        ClearSpeech()
        ' Ctrl+1, Ctrl+2 and Ctrl+3 mute microphone, loopback and background; Ctrl+Shift+F moves
        ' the format to the second entry of the format list; each is announced once even though
        ' the checkbox handlers also react.
        Press(form, Keys.Control Or Keys.D1)
        Press(form, Keys.Control Or Keys.D2)
        Press(form, Keys.Control Or Keys.D3)
        Press(form, Keys.Control Or Keys.Shift Or Keys.F)
        Pump(500)
        Assert.Equal(1, SpokenCount("Say_MicMuted"))
        Assert.Equal(1, SpokenCount("Say_LoopMuted"))
        Assert.Equal(1, SpokenCount("Say_BgMuted"))
        Assert.Equal(1, SpokenLines().Where(Function(l) l = Localization.T("Say_Format", Localization.T("Formats_List").Split("|"c)(1))).Count())
        ' Muting the background through its shortcut is persisted as the default.
        Assert.True(settings.MuteBgDefault)
    End Sub

    <Fact>
    Public Sub ExitRefusedWhileRecordingKeepsTheTrayIconAndCloseToTray()
        settings.MinimizeToTrayOnClose = True
        Dim form = NewForm()
        Dim icon = Field(Of NotifyIcon)(form, "notifyIcon")
        ' Ctrl+R starts recording; the pump lets the engine start before exit is tried.
        Assert.True(Press(form, Keys.Control Or Keys.R))
        Pump(800)
        ' Exit while recording asks once; answering No keeps the program, the tray icon and the
        ' recording.
        Dim asked = Answering(Sub() Field(Of ToolStripMenuItem)(form, "miTrayExit").PerformClick(), Sub(f) f.DialogResult = DialogResult.No)
        Assert.Equal(Localization.T("Msg_RecInProgressExit"), BoxText(Assert.Single(asked)))
        Assert.True(icon.Visible)
        Assert.True(Field(Of AudioEngine)(form, "engine").IsRecording)
        ' Close still only hides to the tray while recording.
        form.Close()
        Pump(300)
        Assert.False(form.IsDisposed)
        Assert.False(form.Visible)
        ' Answering Yes exits, and the tray icon is removed.
        Answering(Sub() Field(Of ToolStripMenuItem)(form, "miTrayExit").PerformClick(), Sub(f) f.DialogResult = DialogResult.Yes)
        Pump(300)
        Assert.False(icon.Visible)
    End Sub

    <Fact>
    Public Sub ContactSendWithoutAnOpenerKeepsTheFormAndRestoresSend()
        ' No opener script is put on PATH here, so the shell start fails.
        Using frm As New FormContact()
            frm.Show()
            Pump(200)
            Field(Of TextBox)(frm, "txtMessage").Text = "Ciao"
            Field(Of CheckBox)(frm, "chkPrivacy").Checked = True
            Dim send = Field(Of Button)(frm, "btnSend")
            ' Answering absorbs the error box; the form must stay open, not report OK, and give
            ' back a usable Send button with its normal caption.
            Answering(Sub() send.PerformClick())
            Assert.True(frm.Visible)
            Assert.NotEqual(DialogResult.OK, frm.DialogResult)
            Assert.True(send.Enabled)
            Assert.Equal(Localization.T("Contact_Btn_Send"), send.Text)
        End Using
    End Sub

    ' ---------------------------------------------------------------- helpers

    Private Shared Sub Hotkey(form As Form1, id As Integer)
        ' WndProc takes its Message ByRef, so the lookup needs the by-reference type or no
        ' overload matches.
        Dim method = GetType(Form1).GetMethod("WndProc", Flags, Nothing, {GetType(Message).MakeByRefType()}, Nothing)
        ' &H312 is WM_HOTKEY; the hotkey id travels in wParam and lParam is left zero.
        method.Invoke(form, {Message.Create(form.Handle, &H312, New IntPtr(id), IntPtr.Zero)})
    End Sub

    Private Shared Function IdOf(actionId As String, form As Form1) As Integer
        ' GetHotkeyIdForAction is private on Form1; it returns the id the form expects in a
        ' WM_HOTKEY message for that action.
        Return CInt(GetType(Form1).GetMethod("GetHotkeyIdForAction", Flags).Invoke(form, {actionId}))
    End Function

    Private Shared Sub Capture(dialog As Form, keyData As Keys)
        Dim box = Field(Of KeyCaptureTextBox)(dialog, "keyCaptureBox")
        ' OnKeyDown is protected, so the key is fed straight to the capture box as if typed.
        GetType(KeyCaptureTextBox).GetMethod("OnKeyDown", Flags).Invoke(box, {New KeyEventArgs(keyData)})
    End Sub

    ''' <summary>
    ''' Puts a program named after the address on PATH; it leaves a marker file when the shell
    ''' start hands the address over.
    ''' </summary>
    Private Function Opener(address As String) As String
        Dim bin = Path.Combine(work, "bin")
        ' The script is named after the whole address; an address with slashes ends up in nested
        ' folders.
        Dim script = Path.Combine(bin, address)
        ' Creating the script's own folder, not just bin, covers those nested folders.
        Directory.CreateDirectory(Path.GetDirectoryName(script))
        ' A new marker name on each call keeps a marker from an earlier call from passing the
        ' check.
        Dim marker = Path.Combine(work, "opened-" & Guid.NewGuid().ToString("N"))
        ' Line endings are LF so sh can read the script; the marker path is single-quoted.
        File.WriteAllText(script, "#!/bin/sh" & vbLf & "touch '" & marker & "'" & vbLf)
        ' The shell start cannot run the script without execute permission, so chmod must finish
        ' first.
        Process.Start("chmod", "+x """ & script & """").WaitForExit()
        ' bin is prepended to the original PATH, not the current one, so repeated calls do not
        ' stack folders.
        Environment.SetEnvironmentVariable("PATH", bin & Path.PathSeparator & oldPath)
        Return marker
    End Function

End Class
