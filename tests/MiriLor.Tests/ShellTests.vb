Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports NAudio.Wave

''' <summary>
''' Main-window shell: menu, tray, keyboard shortcuts and their editor, global hotkeys, spoken
''' announcements, contact form, donate, about and exit. Each test drives the program's own
''' handlers; windows that open meanwhile are answered by a timer on the UI thread, and the
''' "[speech]" lines of the speech stand-in are read from the console.
''' </summary>
Public Class ShellTests
    Implements IDisposable

    Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance
    Private Shared ReadOnly Touched As String() = {
        "UseSR", "AnnounceStartup", "EnableSounds", "Verbosity", "SuspendDuringRec", "MinimizeToTrayOnClose",
        "StartInTrayOnManualStartup", "StartInTrayOnWindowsStartup", "AutoStartWithWindows", "CustomKeyboardShortcuts",
        "EnableGlobalShortcuts", "AnnounceHotkeyFailures", "DonateUrl", "MuteMicDefault", "MuteLoopDefault", "MuteBgDefault",
        "RecMicGainPercent", "RecLoopGainPercent", "RecBgGainPercent", "LastFolder", "LastFormat", "LastMode",
        "Schedule1", "SkippedSchedules", "BgFilePath", "RememberBgFilePath"}

    Private ReadOnly settings As MiriLor.My.MySettings = MiriLor.My.MySettings.Default
    Private ReadOnly saved As New Dictionary(Of String, Object)
    Private ReadOnly oldOut As TextWriter = Console.Out
    Private ReadOnly captured As New StringWriter()
    Private ReadOnly syncOut As TextWriter = TextWriter.Synchronized(captured)
    Private ReadOnly work As String = Path.Combine(Path.GetTempPath(), "shell-tests-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly sessionsBefore As HashSet(Of String) = Sessions()
    Private ReadOnly oldPath As String = Environment.GetEnvironmentVariable("PATH")
    Private ReadOnly oldMic As String = Environment.GetEnvironmentVariable("STANDIN_MIC1_WAV")

    Public Sub New()
        For Each name In Touched
            saved(name) = settings.Item(name)
        Next
        Directory.CreateDirectory(work)
        settings.UseSR = True
        settings.AnnounceStartup = True
        settings.EnableSounds = False
        settings.Verbosity = "Essenziale"
        settings.SuspendDuringRec = False
        settings.MinimizeToTrayOnClose = False
        settings.StartInTrayOnManualStartup = False
        settings.StartInTrayOnWindowsStartup = False
        settings.AutoStartWithWindows = False
        settings.CustomKeyboardShortcuts = ""
        settings.EnableGlobalShortcuts = True
        settings.DonateUrl = ""
        settings.MuteMicDefault = False
        settings.MuteLoopDefault = False
        settings.MuteBgDefault = False
        settings.RecMicGainPercent = 100
        settings.RecLoopGainPercent = 100
        settings.RecBgGainPercent = 100
        settings.LastFolder = work
        settings.LastMode = "Merged"
        settings.Schedule1 = ""
        settings.SkippedSchedules = ""
        settings.Save()
        KeyboardShortcutManager.Instance.ResetAllShortcuts()
        Console.SetOut(syncOut)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Console.SetOut(oldOut)
        Environment.SetEnvironmentVariable("PATH", oldPath)
        Environment.SetEnvironmentVariable("STANDIN_MIC1_WAV", oldMic)
        For Each kv In saved
            settings.Item(kv.Key) = kv.Value
        Next
        settings.Save()
        KeyboardShortcutManager.Instance.ResetAllShortcuts()
        ' Sessions the recordings here left in the temp folder would be offered for recovery by
        ' the next main window.
        For Each leftover In Sessions().Except(sessionsBefore)
            Try : Directory.Delete(leftover, True) : Catch : End Try
        Next
        Try : Directory.Delete(work, True) : Catch : End Try
    End Sub

    ' ---------------------------------------------------------------- jobs

    <Fact>
    Public Sub MenuOpensFromButtonRightClickAndShiftF10AndEachItemReachesItsWindow()
        Dim form = NewForm()
        Dim menuBtn = Field(Of Button)(form, "menuBtn")
        Dim cms = Field(Of ContextMenuStrip)(form, "cmsMain")

        menuBtn.PerformClick()
        Pump(200)
        Assert.True(cms.Visible)
        Assert.True(cms.Items(0).Selected)
        cms.Close()
        Assert.Same(cms, menuBtn.ContextMenuStrip)
        Call GetType(Button).GetMethod("OnKeyDown", Flags).Invoke(menuBtn, {New KeyEventArgs(Keys.Shift Or Keys.F10)})
        Pump(200)
        Assert.True(cms.Visible)
        cms.Close()
        ' The open-menu sound is asked for by the form's handler on Opening.
        Dim opening = OpeningHandlers(cms)
        Assert.Contains(opening, Function(d) d.Target Is form)
        settings.EnableSounds = True
        For Each d In opening.Where(Function(h) h.Target Is form)
            d.DynamicInvoke(cms, New System.ComponentModel.CancelEventArgs())
        Next
        settings.EnableSounds = False

        Dim opened As New Dictionary(Of String, String)
        For Each item In {"miPrefs", "miChannelStrip", "miAutoRecording", "miScheduler", "miHelp", "miDonate", "miContact", "miAbout"}
            Dim mi = Field(Of ToolStripMenuItem)(form, item)
            Dim seen = Answering(Sub() mi.PerformClick(), AddressOf CloseIt)
            opened(item) = String.Join(",", seen.Select(Function(f) If(IsBox(f), "box:" & BoxText(f), f.GetType().Name)))
        Next
        Assert.Equal("FormSettings", opened("miPrefs"))
        Assert.Equal("FormChannelStrip", opened("miChannelStrip"))
        Assert.Equal("FormAutoRecording", opened("miAutoRecording"))
        Assert.Equal("FormScheduler", opened("miScheduler"))
        Assert.NotEqual("", opened("miHelp"))
        Assert.Equal("box:" & Localization.T("Msg_DonateNotConfigured"), opened("miDonate"))
        Assert.Equal("FormContact", opened("miContact"))
        Assert.StartsWith("box:", opened("miAbout"))

        Field(Of ToolStripMenuItem)(form, "miExit").PerformClick()
        Pump(300)
        Assert.True(form.IsDisposed OrElse Not form.Visible)
        Finish(form)
    End Sub

    <Fact>
    Public Sub TrayHidesOnCloseShowsAgainOpensSettingsExitsAndStartsHidden()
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
        icon.GetType().GetMethod("OnDoubleClick", Flags).Invoke(icon, {EventArgs.Empty})
        Pump(300)
        Assert.True(form.Visible)

        Dim seen = Answering(Sub() Field(Of ToolStripMenuItem)(form, "miTraySettings").PerformClick(), AddressOf CloseIt)
        Assert.Equal({"FormSettings"}, seen.Select(Function(f) f.GetType().Name).ToArray())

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

        settings.StartInTrayOnManualStartup = True
        ClearSpeech()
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
        Environment.SetEnvironmentVariable("STANDIN_MIC1_WAV", WriteTone(Path.Combine(work, "voice.wav"), 3, 0.3F))
        Dim form = NewForm()
        UseWavFormat(form)
        Dim mgr = KeyboardShortcutManager.Instance
        Dim skipped = {"StartRecording", "StopRecording", "PauseResume", "TestRecording", "ExitApp", "ExitAppAlt"}
        Dim notHandled As New List(Of String)
        For Each s In mgr.GetAllShortcuts().Where(Function(x) Not x.IsGlobal AndAlso Not skipped.Contains(x.ActionId))
            Dim handled As Boolean
            Answering(Sub() handled = Press(form, s.CurrentModifiers Or s.CurrentKey), AddressOf CloseIt)
            Field(Of ContextMenuStrip)(form, "cmsMain").Close()
            If Not handled Then notHandled.Add(s.ActionId)
        Next
        Assert.Empty(notHandled)
        ' ToggleAnnouncements above turned the voice off; a preview that started is stopped.
        settings.UseSR = True
        Dim monitor = Field(Of RealTimeMonitor)(form, "rtMon")
        If monitor IsNot Nothing AndAlso monitor.IsActive Then Press(form, Keys.Control Or Keys.U)
        Pump(500)
        Assert.True(Field(Of CheckBox)(form, "chkMuteMic").Checked)
        Assert.Equal(1, SpokenCount("Say_MicMuted"))
        Assert.True(Field(Of RadioButton)(form, "optSeparato").Checked)

        ClearSpeech()
        Assert.True(Press(form, Keys.Control Or Keys.R))
        Pump(1500)
        Assert.True(Press(form, Keys.Control Or Keys.P))
        Assert.True(Field(Of AudioEngine)(form, "engine").IsPaused)
        Assert.True(Press(form, Keys.Control Or Keys.P))
        Pump(500)
        Assert.True(Press(form, Keys.Control Or Keys.S))
        Dim avvia = Field(Of Button)(form, "btnAvvia")
        Pump(15000, Function() avvia.Enabled)
        Pump(500)
        Assert.True(avvia.Enabled)
        Assert.Equal(1, SpokenCount("Say_RecStarted"))
        Assert.Equal(1, SpokenCount("Say_Pause"))
        Assert.Equal(1, SpokenCount("Say_Resume"))
        Dim wavs = Directory.GetFiles(work, "*.wav", SearchOption.AllDirectories).Where(Function(f) Not f.EndsWith("voice.wav")).ToList()
        Assert.NotEmpty(wavs)
        For Each wav In wavs
            Using reader As New WaveFileReader(wav)
                Assert.InRange(reader.TotalTime.TotalSeconds, 1.0, 10.0)
            End Using
        Next

        Assert.True(Press(form, Keys.Control Or Keys.T))
        Pump(1000)
        Assert.True(Field(Of Boolean)(form, "isTestUI"))
        Assert.True(Press(form, Keys.Control Or Keys.T))
        Pump(12000, Function() Not Field(Of Boolean)(form, "isTestUI"))
        Assert.False(Field(Of Boolean)(form, "isTestUI"))

        Assert.True(Press(form, Keys.Control Or Keys.Q))
        Pump(300)
        Assert.True(form.IsDisposed OrElse Not form.Visible)
        Finish(form)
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
            Run(dlg, "SelectShortcutByActionId", "StatusReport")
            Answering(Sub() Run(dlg, "BtnEditShortcut_Click", Nothing, EventArgs.Empty),
                      Sub(f)
                          If TypeOf f Is EditShortcutDialog Then
                              f.BeginInvoke(Sub()
                                                Capture(f, Keys.Control Or Keys.R)
                                                conflictShown = Field(Of Label)(f, "lblConflict").Visible
                                                Field(Of Button)(f, "btnOK").PerformClick()
                                                keptOpen = f.Visible AndAlso f.DialogResult = DialogResult.None
                                                Field(Of Button)(f, "btnOK").PerformClick()
                                            End Sub)
                          ElseIf IsBox(f) Then
                              boxes += 1
                              f.DialogResult = If(boxes = 1, DialogResult.No, DialogResult.Yes)
                          End If
                      End Sub)
            Assert.True(conflictShown)
            Assert.True(keptOpen)
            Assert.Equal(Keys.R, mgr.GetShortcut("StatusReport").CurrentKey)
            Assert.Equal(Keys.None, mgr.GetShortcut("StartRecording").CurrentKey)

            Answering(Sub() Run(dlg, "BtnResetShortcut_Click", Nothing, EventArgs.Empty), Sub(f) f.DialogResult = DialogResult.Yes)
            Assert.Equal(Keys.I, mgr.GetShortcut("StatusReport").CurrentKey)
            Assert.Equal(Keys.None, mgr.GetShortcut("StartRecording").CurrentKey)
            Answering(Sub() Run(dlg, "BtnResetAllShortcuts_Click", Nothing, EventArgs.Empty), Sub(f) f.DialogResult = DialogResult.Yes)
            Assert.Equal(Keys.R, mgr.GetShortcut("StartRecording").CurrentKey)

            Run(dlg, "SelectShortcutByActionId", "StatusReport")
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
        Assert.Contains("ActionId=""StatusReport""", New MiriLor.My.MySettings().CustomKeyboardShortcuts)

        ' A new start begins from the defaults and reads the saved shortcut back.
        mgr.ResetAllShortcuts()
        Dim form = NewForm()
        ClearSpeech()
        Assert.True(Press(form, Keys.Control Or Keys.J))
        Pump(500)
        Assert.Equal(1, SpokenLines().Where(Function(l) l.StartsWith(Localization.T("Status_Ready"))).Count())
        Finish(form)
    End Sub

    <Fact>
    Public Sub GlobalHotkeysNotRegisteredLeaveStartupAndSchedulesAndHotkeyMessagesRunTheirAction()
        settings.Schedule1 = "Radio|2031-05-04 09:30|30|True|PENDING|"
        Dim answer = GetType(Form1).GetMethod("RegisterHotKey", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {IntPtr.Zero, 1, 0, CInt(Keys.F9)})
        Assert.False(CBool(answer))

        Dim form = NewForm()
        Assert.Same(KeyboardShortcutManager.Instance, Field(Of KeyboardShortcutManager)(form, "shortcutManager"))
        Assert.Single(Field(Of List(Of ScheduleItem))(form, "schedules"))
        Assert.True(Field(Of System.Windows.Forms.Timer)(form, "scheduleTimer").Enabled)

        Hotkey(form, IdOf("GlobalMuteMic", form))
        Pump(400)
        Assert.True(Field(Of CheckBox)(form, "chkMuteMic").Checked)
        Assert.Equal(1, SpokenCount("Say_MicMuted"))
        form.Hide()
        Hotkey(form, IdOf("GlobalShowApp", form))
        Pump(300)
        Assert.True(form.Visible)
        Finish(form)
    End Sub

    <Fact>
    Public Sub AnnouncementsAreSpokenOnceAndFollowVerbositySuspensionMuteAndRepeat()
        settings.Verbosity = "Dettagliata"
        Dim form = NewForm()
        Pump(400)
        Assert.Equal(1, SpokenCount("Say_Ready"))

        Run(form, "HandleEngineLog", "Attenzione: CLIP microfono.")
        Run(form, "HandleEngineLog", "Attenzione: CLIP microfono.")
        Run(form, "HandleEngineLog", "Silenzio prolungato loopback.")
        settings.Verbosity = "Essenziale"
        Run(form, "HandleEngineLog", "Fine silenzio loopback.")
        settings.Verbosity = "Dettagliata"
        settings.SuspendDuringRec = True
        SetField(form, "isRecordingUI", True)
        Run(form, "HandleEngineLog", "Clip loopback terminato.")
        SetField(form, "isRecordingUI", False)
        Pump(400)
        Assert.Equal(1, SpokenCount("Say_ClipMicOn"))
        Assert.Equal(1, SpokenCount("Say_SilenceLoopOn"))
        Assert.Equal(0, SpokenCount("Say_SilenceLoopOff"))
        Assert.Equal(0, SpokenCount("Say_ClipLoopOff"))

        Press(form, Keys.Control Or Keys.Shift Or Keys.M)
        Press(form, Keys.Control Or Keys.D2)
        Press(form, Keys.Control Or Keys.Shift Or Keys.M)
        Press(form, Keys.Control Or Keys.Shift Or Keys.V)
        Pump(500)
        Assert.Equal(1, SpokenCount("Say_VoiceOff"))
        Assert.Equal(0, SpokenCount("Say_LoopMuted"))
        Assert.Equal(2, SpokenCount("Say_VoiceOn"))
        Assert.True(settings.UseSR)
        Finish(form)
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

            send.PerformClick()
            Assert.Equal(Color.LightPink, message.BackColor)
            Assert.True(frm.Visible)
            message.Text = "Stop muto"
            send.PerformClick()
            Assert.Equal(Color.LightPink, privacy.BackColor)
            Assert.True(frm.Visible)

            Field(Of TextBox)(frm, "txtName").Text = "Anna"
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
            Dim mailto = "mailto:support@contact.example?subject=" & Uri.EscapeDataString("DORRALIX Recorder - " & Localization.T("Contact_Cat_Bug")) &
                         "&body=" & Uri.EscapeDataString(body.ToString())
            ' Handed to the desktop: under Mono the shell start runs a program of that name on PATH.
            Dim marker = Opener(mailto)
            send.PerformClick()
            Pump(3000, Function() File.Exists(marker))
            Assert.True(File.Exists(marker))
            Assert.Equal(DialogResult.OK, frm.DialogResult)
        End Using
    End Sub

    <Fact>
    Public Sub DonateOpensTheUrlAboutShowsTheVersionAndExitAsksWhileRecording()
        settings.DonateUrl = "https://donate.example/mirilor"
        Dim marker = Opener(settings.DonateUrl)
        Dim form = NewForm()
        Field(Of ToolStripMenuItem)(form, "miDonate").PerformClick()
        Pump(3000, Function() File.Exists(marker))
        Assert.True(File.Exists(marker))
        Pump(300)
        Assert.Equal(1, SpokenCount("Say_DonateOpened"))

        Dim about = Answering(Sub() Field(Of ToolStripMenuItem)(form, "miAbout").PerformClick(), AddressOf CloseIt).Single()
        Assert.Equal(Localization.T("About_Title"), about.Text)
        Dim v = FileVersionInfo.GetVersionInfo(GetType(Form1).Assembly.Location)
        Assert.Equal(Localization.T("About_Body", v.FileMajorPart & "." & v.FileMinorPart & "." & v.FileBuildPart), BoxText(about))

        UseWavFormat(form)
        Assert.True(Press(form, Keys.Control Or Keys.R))
        Pump(1000)
        Dim asked = Answering(Sub() Field(Of ToolStripMenuItem)(form, "miExit").PerformClick(), Sub(f) f.DialogResult = DialogResult.Yes)
        Assert.Equal(Localization.T("Msg_RecInProgressExit"), BoxText(asked.Single()))
        Pump(300)
        Assert.True(form.IsDisposed OrElse Not form.Visible)
        Finish(form)
    End Sub

    ' ------------------------------------------------- rules and branches the jobs rest on

    <Fact>
    Public Sub ConflictCheckAndCustomShortcutsRoundTripThroughSettings()
        Dim mgr = KeyboardShortcutManager.Instance
        Assert.Equal("StartRecording", mgr.IsKeyCombinationInUse(Keys.Control, Keys.R, "StatusReport"))
        Assert.Null(mgr.IsKeyCombinationInUse(Keys.Control, Keys.R, "StartRecording"))
        Assert.Equal("ExitAppAlt", mgr.IsKeyCombinationInUse(Keys.Alt, Keys.F4, "GlobalShowApp"))
        Assert.Null(mgr.IsKeyCombinationInUse(Keys.Control, Keys.J, "StatusReport"))

        mgr.GetShortcut("GlobalShowApp").CurrentModifiers = Keys.LWin Or Keys.Control Or Keys.Shift
        mgr.GetShortcut("GlobalShowApp").CurrentKey = Keys.J
        mgr.GetShortcut("StartRecording").CurrentModifiers = Keys.None
        mgr.GetShortcut("StartRecording").CurrentKey = Keys.None
        mgr.GetShortcut("ExitAppAlt").CurrentKey = Keys.F5
        mgr.SaveToSettings()
        Dim stored = New MiriLor.My.MySettings().CustomKeyboardShortcuts
        Assert.DoesNotContain("ExitAppAlt", stored)
        Assert.DoesNotContain("StatusReport", stored)

        mgr.ResetAllShortcuts()
        mgr.GetShortcut("ExitAppAlt").ResetToDefault()
        ' Saved data cannot move a fixed shortcut.
        settings.CustomKeyboardShortcuts = stored.Replace("</CustomShortcuts>", "<Shortcut ActionId=""ExitAppAlt"" Modifiers=""0"" Key=""116"" /></CustomShortcuts>")
        mgr.LoadFromSettings()
        Assert.Equal(Keys.LWin Or Keys.Control Or Keys.Shift, mgr.GetShortcut("GlobalShowApp").CurrentModifiers)
        Assert.Equal("Ctrl+Shift+Win+J", mgr.GetShortcut("GlobalShowApp").CurrentKeysText)
        Assert.Equal(Keys.None, mgr.GetShortcut("StartRecording").CurrentKey)
        Assert.Equal(Keys.F4, mgr.GetShortcut("ExitAppAlt").CurrentKey)
        Assert.False(mgr.GetShortcut("StatusReport").IsModified)
    End Sub

    <Fact>
    Public Sub EveryGlobalShortcutIsRegisteredUnderTheIdTheWindowDispatches()
        Dim form = NewForm()
        Dim mgr = KeyboardShortcutManager.Instance
        Dim ids As New HashSet(Of Integer)
        For Each s In mgr.GetAllShortcuts().Where(Function(x) x.IsGlobal)
            Dim registered = CInt(GetType(KeyboardShortcutManager).GetMethod("GetHotkeyId", Flags).Invoke(mgr, {s.ActionId}))
            Assert.True(registered > 0, s.ActionId)
            Assert.Equal(registered, IdOf(s.ActionId, form))
            Assert.True(ids.Add(registered), s.ActionId)
        Next
        Finish(form)
    End Sub

    <Fact>
    Public Sub ToggledSettingsAreAnnouncedOnceWhateverTheirCheckboxHandlerSays()
        Dim form = NewForm()
        Dim formats = Field(Of ComboBox)(form, "cboFormato")
        formats.Items.Clear()
        formats.Items.AddRange({"WAV", "MP3 (LAME)", "FLAC"})
        formats.SelectedIndex = 0
        Pump(300)
        ClearSpeech()
        Press(form, Keys.Control Or Keys.D1)
        Press(form, Keys.Control Or Keys.D2)
        Press(form, Keys.Control Or Keys.D3)
        Press(form, Keys.Control Or Keys.Shift Or Keys.F)
        Pump(500)
        Assert.Equal(1, SpokenCount("Say_MicMuted"))
        Assert.Equal(1, SpokenCount("Say_LoopMuted"))
        Assert.Equal(1, SpokenCount("Say_BgMuted"))
        Assert.Equal(1, SpokenLines().Where(Function(l) l = Localization.T("Say_Format", "MP3 (LAME)")).Count())
        Assert.True(settings.MuteBgDefault)
        Finish(form)
    End Sub

    <Fact>
    Public Sub ExitRefusedWhileRecordingKeepsTheTrayIconAndCloseToTray()
        settings.MinimizeToTrayOnClose = True
        Dim form = NewForm()
        UseWavFormat(form)
        Dim icon = Field(Of NotifyIcon)(form, "notifyIcon")
        Assert.True(Press(form, Keys.Control Or Keys.R))
        Pump(800)
        Dim asked = Answering(Sub() Field(Of ToolStripMenuItem)(form, "miTrayExit").PerformClick(), Sub(f) f.DialogResult = DialogResult.No)
        Assert.Single(asked)
        Assert.True(icon.Visible)
        Assert.True(Field(Of AudioEngine)(form, "engine").IsRecording)
        form.Close()
        Pump(300)
        Assert.False(form.IsDisposed)
        Assert.False(form.Visible)
        Answering(Sub() Field(Of ToolStripMenuItem)(form, "miTrayExit").PerformClick(), Sub(f) f.DialogResult = DialogResult.Yes)
        Pump(300)
        Assert.False(icon.Visible)
        Finish(form)
    End Sub

    <Fact>
    Public Sub ContactSendWithoutAnOpenerKeepsTheFormAndRestoresSend()
        Using frm As New FormContact()
            frm.Show()
            Pump(200)
            Field(Of TextBox)(frm, "txtMessage").Text = "Ciao"
            Field(Of CheckBox)(frm, "chkPrivacy").Checked = True
            Dim send = Field(Of Button)(frm, "btnSend")
            send.PerformClick()
            Pump(200)
            Assert.True(frm.Visible)
            Assert.NotEqual(DialogResult.OK, frm.DialogResult)
            Assert.True(send.Enabled)
            Assert.Equal(Localization.T("Contact_Btn_Send"), send.Text)
        End Using
    End Sub

    ' ---------------------------------------------------------------- helpers

    Private Function NewForm() As Form1
        Dim form As New Form1()
        form.Show()
        Pump(300)
        Return form
    End Function

    ''' <summary>Closes the window for good, whatever MinimizeToTrayOnClose says.</summary>
    Private Shared Sub Finish(form As Form1)
        If Not form.IsDisposed Then
            SetField(form, "isExitingFromTray", True)
            form.Close()
            form.Dispose()
        End If
        Pump(100)
    End Sub

    Private Shared Sub UseWavFormat(form As Form1)
        Dim formats = Field(Of ComboBox)(form, "cboFormato")
        formats.Items.Clear()
        formats.Items.Add("WAV")
        formats.SelectedIndex = 0
    End Sub

    Private Shared Function Press(form As Form1, keyData As Keys) As Boolean
        Dim method = GetType(Form1).GetMethod("ProcessCmdKey", Flags, Nothing, {GetType(Message).MakeByRefType(), GetType(Keys)}, Nothing)
        Return CBool(method.Invoke(form, {Message.Create(form.Handle, &H100, IntPtr.Zero, IntPtr.Zero), keyData}))
    End Function

    Private Shared Sub Hotkey(form As Form1, id As Integer)
        Dim method = GetType(Form1).GetMethod("WndProc", Flags, Nothing, {GetType(Message).MakeByRefType()}, Nothing)
        method.Invoke(form, {Message.Create(form.Handle, &H312, New IntPtr(id), IntPtr.Zero)})
    End Sub

    Private Shared Function IdOf(actionId As String, form As Form1) As Integer
        Return CInt(GetType(Form1).GetMethod("GetHotkeyIdForAction", Flags).Invoke(form, {actionId}))
    End Function

    Private Shared Sub Capture(dialog As Form, keyData As Keys)
        Dim box = Field(Of KeyCaptureTextBox)(dialog, "keyCaptureBox")
        GetType(KeyCaptureTextBox).GetMethod("OnKeyDown", Flags).Invoke(box, {New KeyEventArgs(keyData)})
    End Sub

    Private Shared Function OpeningHandlers(menu As ContextMenuStrip) As List(Of [Delegate])
        Dim key = GetType(ToolStripDropDown).GetField("OpeningEvent", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        Dim events = DirectCast(GetType(System.ComponentModel.Component).GetProperty("Events", Flags).GetValue(menu), System.ComponentModel.EventHandlerList)
        Dim handler = events(key)
        Return If(handler Is Nothing, New List(Of [Delegate]), handler.GetInvocationList().ToList())
    End Function

    ''' <summary>
    ''' Runs action on the UI thread; each window that opens meanwhile is handed once to answer,
    ''' from a timer tick inside the modal loop. Returns the windows in the order they opened.
    ''' </summary>
    Private Shared Function Answering(action As Action, answer As Action(Of Form)) As List(Of Form)
        Dim seen As New List(Of Form)
        Dim known As New HashSet(Of Form)(Application.OpenForms.Cast(Of Form)())
        Using timer As New System.Windows.Forms.Timer() With {.Interval = 100}
            AddHandler timer.Tick, Sub()
                                       For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                                           If Not known.Contains(f) AndAlso f.Visible Then
                                               known.Add(f)
                                               seen.Add(f)
                                               answer(f)
                                           End If
                                       Next
                                   End Sub
            timer.Start()
            action()
            Pump(200)
            timer.Stop()
        End Using
        Return seen
    End Function

    Private Shared Sub CloseIt(f As Form)
        If IsBox(f) Then f.DialogResult = DialogResult.OK Else f.Close()
    End Sub

    Private Shared Function IsBox(f As Form) As Boolean
        Return f.GetType().Name = "MessageBoxForm"
    End Function

    Private Shared Function BoxText(f As Form) As String
        Dim fi = f.GetType().GetField("msgbox_text", Flags)
        Return If(fi Is Nothing, f.Text, CStr(fi.GetValue(f)))
    End Function

    ''' <summary>
    ''' Puts a program named after the address on PATH; it leaves a marker file when the shell
    ''' start hands the address over.
    ''' </summary>
    Private Function Opener(address As String) As String
        Dim bin = Path.Combine(work, "bin")
        Dim script = Path.Combine(bin, address)
        Directory.CreateDirectory(Path.GetDirectoryName(script))
        Dim marker = Path.Combine(work, "opened-" & Guid.NewGuid().ToString("N"))
        File.WriteAllText(script, "#!/bin/sh" & vbLf & "touch '" & marker & "'" & vbLf)
        Process.Start("chmod", "+x """ & script & """").WaitForExit()
        Environment.SetEnvironmentVariable("PATH", bin & Path.PathSeparator & oldPath)
        Return marker
    End Function

    Private Shared Function WriteTone(file As String, seconds As Integer, amplitude As Single) As String
        Dim format = New WaveFormat(48000, 16, 1)
        Using writer As New WaveFileWriter(file, format)
            For i = 0 To 48000 * seconds - 1
                writer.WriteSample(amplitude * CSng(Math.Sin(2 * Math.PI * 440 * i / 48000)))
            Next
        End Using
        Return file
    End Function

    ''' <summary>Recording session folders of this process (the engine names them after its id).</summary>
    Private Shared Function Sessions() As HashSet(Of String)
        Return New HashSet(Of String)(Directory.GetDirectories(Path.GetTempPath(), "MiriLor_*_" & Process.GetCurrentProcess().Id))
    End Function

    Private Sub ClearSpeech()
        SyncLock syncOut
            captured.GetStringBuilder().Clear()
        End SyncLock
    End Sub

    Private Function SpokenLines() As List(Of String)
        Dim text As String
        SyncLock syncOut
            text = captured.ToString()
        End SyncLock
        Return text.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).
            Select(Function(l) l.TrimEnd(vbCr(0))).
            Where(Function(l) l.StartsWith("[speech] ")).
            Select(Function(l) l.Substring(9)).ToList()
    End Function

    Private Function SpokenCount(key As String) As Integer
        Dim said = Localization.T(key)
        Return SpokenLines().Where(Function(l) l = said).Count()
    End Function

    Private Shared Sub Pump(ms As Integer, Optional until As Func(Of Boolean) = Nothing)
        Dim sw = Stopwatch.StartNew()
        While sw.ElapsedMilliseconds < ms
            Application.DoEvents()
            If until IsNot Nothing AndAlso until() Then Exit While
            Thread.Sleep(15)
        End While
    End Sub

End Class
