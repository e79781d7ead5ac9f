Imports System.IO
Imports NAudio.CoreAudioApi
Imports NAudio.Wave

''' <summary>
''' Live monitor, channel strip, settings window, file-naming window and input mode, driven through
''' the main window and the program's own windows, on tones played by the stand-in devices.
''' </summary>
Public Class MonitorAndSettingsTests
    Inherits ProgramTest

    ''' <summary>
    ''' The WasapiOut in stubs writes each playback to this file and opens a new writer every time
    ''' its play loop starts, so the file holds the latest playback.
    ''' </summary>
    Private ReadOnly speakers As String = Path.Combine(work, "speakers.wav")

    Public Sub New()
        ' The variable must be set before any preview starts, because WasapiOut reads it when its
        ' play loop begins.
        Environment.SetEnvironmentVariable("STANDIN_SPEAKERS_WAV", speakers)
    End Sub

    ' ---------------------------------------------------------------- jobs

    <Fact>
    Public Sub PreviewPlaysMicExtraMicLoopbackAndBackgroundOnTheSpeakers()
        settings.MicInputMode = "Mono"
        settings.EnableLoopbackInMonitor = True
        settings.MultiMicEnabled = True
        settings.MultiMicConfig1 = SecondMic
        ' The capture in stubs loads the WAV named by each endpoint's variable, so mic, second mic
        ' and loopback each carry their own tone (440, 1000 and 660 Hz), with 880 Hz for the
        ' background.
        Environment.SetEnvironmentVariable("STANDIN_MIC1_WAV", Tone("mic.wav", 440))
        Environment.SetEnvironmentVariable("STANDIN_MIC2_WAV", Tone("mic2.wav", 1000))
        Environment.SetEnvironmentVariable("STANDIN_LOOPBACK_WAV", Tone("system.wav", 660))
        Dim form = NewForm()
        settings.BgFilePath = Tone("bg.wav", 880)
        ' With a 500 ms offset, the background is silent at the start of the speakers' file, which
        ' is checked over 0 to 0.4 s below.
        settings.BgOffsetMs = 500

        Preview(form, Sub() Pump(1500))

        ' Between 0.6 and 1.4 s of playback every source must be heard, with each tone's level
        ' between 0.05 and 1.0.
        For Each hz In {440, 1000, 660, 880}
            Assert.InRange(Level(speakers, hz, 0.6, 1.4), 0.05, 1.0)
        Next
        Assert.True(Level(speakers, 880, 0.0, 0.4) < 0.03, "the background starts after its offset")

        ' Menu -> settings during the preview: the loopback option restarts it, extra mic and all.
        Assert.True(Press(form, Keys.Control Or Keys.U))
        Answering(Sub() Field(Of ToolStripMenuItem)(form, "miPrefs").PerformClick(),
                  Sub(f)
                      Field(Of CheckBox)(f, "chkIncludeLoop").Checked = False
                      f.Close()
                  End Sub)
        Pump(1500)
        Press(form, Keys.Control Or Keys.U)
        Assert.True(Level(speakers, 660, 0.6, 1.4) < 0.03, "restarted without the loopback")
        Assert.InRange(Level(speakers, 1000, 0.6, 1.4), 0.05, 1.0)
    End Sub

    <Fact>
    Public Sub ChannelStripChangesReachRunningPreviewAndNextExport()
        Environment.SetEnvironmentVariable("STANDIN_MIC1_WAV", Tone("mic.wav", 440))
        Dim form = NewForm()
        ' The clock starts before the preview, so gatedAt only approximates the time in the
        ' speakers' file, and the gate check looks from 0.5 s after it.
        Dim clock = Stopwatch.StartNew()
        Dim gatedAt As Double
        Preview(form, Sub()
                          Using strip As New FormChannelStrip()
                              strip.Show()
                              Pump(700)
                              ' Presets -> Podcast, then the gate threshold raised to 0 dBFS shuts the mic.
                              Field(Of ContextMenuStrip)(strip, "cmsPresets").Items(1).PerformClick()
                              Pump(400)
                              Assert.True(Field(Of NumericUpDown)(strip, "numGateThreshold").Enabled, "effects usable once the preset turns the mic on")
                              ' At 0 dBFS the threshold lies above the tone, whose 0.25 peak is
                              ' about -12 dBFS, so the gate shuts the mic.
                              Field(Of NumericUpDown)(strip, "numGateThreshold").Value = 0
                              gatedAt = clock.Elapsed.TotalSeconds
                              Pump(1000)
                          End Using
                      End Sub)

        ' Before the gate was raised, from 0.2 to 0.6 s, the mic tone plays.
        Assert.InRange(Level(speakers, 440, 0.2, 0.6), 0.1, 1.0)
        Assert.True(Level(speakers, 440, gatedAt + 0.5, gatedAt + 0.9) < 0.03, "gate")
        ' A fresh MySettings reads what was saved: the strip stores each change at once, and the
        ' compressor ratio of 4 comes from the Podcast preset, since the test never sets it.
        Dim reread As New MiriLor.My.MySettings()
        Assert.True(reread.Fx_Mic_Enable AndAlso reread.Fx_Mic_Gate_Enable)
        Assert.Equal(0, reread.Fx_Mic_Gate_ThresholdDb)
        Assert.Equal(4D, reread.Fx_Mic_Comp_Ratio)

        ' Recording 1.2 s afterwards must give one file, in which the gate set during the preview
        ' still silences the mic.
        Dim exported = Assert.Single(Record(form, 1.2))
        Assert.True(Level(exported, 440, 0.5, 1.0) < 0.03, "gate in the export")
    End Sub

    <Fact>
    Public Sub SettingsWindowLoadsEveryTabAndSavesEachChangeAtOnce()
        ' Known values are saved first so that what the window loads can be checked against them.
        settings.BgOffsetMs = 1200 : settings.RecBgGainPercent = 70 : settings.DuckingEnabled = True : settings.Verbosity = "Dettagliata"
        settings.FadeOutMs = 900 : settings.EnableLoopbackInMonitor = True : settings.PreviewLatencyMs = 100
        settings.MinimizeToTrayOnClose = False : settings.EnableGlobalShortcuts = True : settings.MonitorOutputDeviceId = ""
        settings.Save()
        Dim bg = Tone("bg.wav", 880)
        Dim launcher = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Startup), "MiriLor_Launcher.vbs")

        Using f As New FormSettings()
            ' Loaded from the settings.
            Assert.Equal(1200D, Field(Of NumericUpDown)(f, "numOffset").Value)
            Assert.Equal(70D, Field(Of NumericUpDown)(f, "numVol").Value)
            Assert.True(Field(Of CheckBox)(f, "chkDucking").Checked)
            ' Verbosity Dettagliata loads as index 1; the index 0 chosen below is read back as
            ' Essenziale.
            Assert.Equal(1, Field(Of ComboBox)(f, "cboVerb").SelectedIndex)
            Assert.Equal(900D, Field(Of NumericUpDown)(f, "numFadeOut").Value)
            Assert.True(Field(Of CheckBox)(f, "chkIncludeLoop").Checked)
            ' A stored latency of 100 ms loads as slider position 19.
            Assert.Equal(19, Field(Of TrackBar)(f, "sldPreviewLatency").Value)

            ' One change per tab, as a user makes them.
            Field(Of CheckBox)(f, "chkMinimizeToTray").Checked = True
            Field(Of CheckBox)(f, "chkStartInTrayManual").Checked = True
            ' Ticking autostart writes a launcher script into the user's Startup folder and
            ' unticking deletes it; the script passes /autostart after the quoted executable path.
            Field(Of CheckBox)(f, "chkAutoStartWindows").Checked = True
            Assert.True(File.Exists(launcher))
            Assert.Contains(Application.ExecutablePath & """ & Chr(34) & "" /autostart""", File.ReadAllText(launcher))
            Field(Of CheckBox)(f, "chkAutoStartWindows").Checked = False
            Assert.False(File.Exists(launcher))
            Field(Of TextBox)(f, "txtFile").Text = bg
            ' SavePath stores the path typed into txtFile as the background file.
            Run(f, "SavePath", f, EventArgs.Empty)
            Field(Of CheckBox)(f, "chkLoop").Checked = True
            Field(Of NumericUpDown)(f, "numOffset").Value = 2500
            Field(Of NumericUpDown)(f, "numVol").Value = 40
            Field(Of CheckBox)(f, "chkDucking").Checked = False
            Field(Of NumericUpDown)(f, "numSoglia").Value = -35
            Field(Of CheckBox)(f, "chkSuspendDuringRec").Checked = True
            Field(Of ComboBox)(f, "cboVerb").SelectedIndex = 0
            Field(Of CheckBox)(f, "chkOpenFolder").Checked = True
            Field(Of CheckBox)(f, "chkFadeIn").Checked = True
            Field(Of NumericUpDown)(f, "numFadeIn").Value = 400
            Field(Of CheckBox)(f, "chkIncludeLoop").Checked = False
            Field(Of CheckBox)(f, "chkAutoMuteMic").Checked = True
            Dim outs = Field(Of ComboBox)(f, "cboMonOut")
            ' Passing through -1 makes selecting index 0 raise a change even when it was already
            ' selected, so the first output device, the default render endpoint, is saved.
            outs.SelectedIndex = -1 : outs.SelectedIndex = 0
            Field(Of TrackBar)(f, "sldPreviewLatency").Value = 30
            ' Apply stores slider position 30, read back below as 153 ms; the latency test then
            ' only moves the slider, so the stored value stays the one from Apply.
            Answering(Sub() Run(f, "BtnApplyLatency_Click", f, EventArgs.Empty))
            Answering(Sub() Run(f, "BtnTestLatency_Click", f, EventArgs.Empty))
            ' The stand-in output plays at the first latency probed, 20 ms.
            Assert.Equal(3, Field(Of TrackBar)(f, "sldPreviewLatency").Value)
            Field(Of CheckBox)(f, "chkEnableGlobalShortcuts").Checked = False
        End Using

        ' What a restart reads back from user.config.
        Dim r As New MiriLor.My.MySettings()
        Assert.True(r.MinimizeToTrayOnClose AndAlso r.StartInTrayOnManualStartup)
        Assert.False(r.AutoStartWithWindows)
        Assert.Equal(bg, r.BgFilePath)
        Assert.True(r.BgLoop)
        Assert.Equal(2500, r.BgOffsetMs)
        Assert.Equal(40, r.RecBgGainPercent)
        Assert.False(r.DuckingEnabled)
        Assert.Equal(-35, r.DuckingThresholdDb)
        Assert.True(r.SuspendDuringRec)
        Assert.Equal("Essenziale", r.Verbosity)
        Assert.True(r.OpenFolderAfterExport)
        Assert.True(r.FadeInEnabled)
        Assert.Equal(400, r.FadeInMs)
        Assert.False(r.EnableLoopbackInMonitor)
        Assert.True(r.AutoMuteMicWithBackground)
        Assert.Equal(New MMDeviceEnumerator().GetDefaultAudioEndpoint(DataFlow.Render, Role.Multimedia).ID, r.MonitorOutputDeviceId)
        Assert.Equal(153, r.PreviewLatencyMs)
        Assert.False(r.EnableGlobalShortcuts)
    End Sub

    <Fact>
    Public Sub NamingWindowEditsPatternAndNextRecordingIsNamedByIt()
        Environment.SetEnvironmentVariable("STANDIN_MIC1_WAV", Tone("mic.wav", 440))
        Using f As New FormFileNaming()
            f.Show()
            Dim list = Field(Of ListBox)(f, "lstSelectedOrder")
            Dim preview = Field(Of TextBox)(f, "txtPreview")
            Dim remove = Sub(i As Integer)
                             list.SelectedIndex = i
                             Run(f, "BtnRemove_Click", f, EventArgs.Empty)
                         End Sub
            Dim addAfter = Sub(i As Integer, id As String)
                               list.SelectedIndex = i
                               ' Token nodes sit one level under the category nodes; the node
                               ' whose FileNamingToken Id matches is clicked, which inserts it
                               ' after the selected list item.
                               Dim node = Field(Of TreeView)(f, "tvCategories").Nodes.Cast(Of TreeNode)().SelectMany(Function(c) c.Nodes.Cast(Of TreeNode)()).First(Function(n) DirectCast(n.Tag, FileNamingToken).Id = id)
                               Run(f, "TvCategories_NodeMouseClick", f, New TreeNodeMouseClickEventArgs(node, MouseButtons.Left, 1, 0, 0))
                           End Sub

            ' Default: name _ date _ time. Remove one, then Reset brings it back.
            Assert.Equal(5, list.Items.Count)
            remove(4)
            Run(f, "BtnReset_Click", f, EventArgs.Empty)
            Assert.Equal(5, list.Items.Count)

            ' name - date _ mode, the mode moved up and back down, the name typed by the user.
            remove(4)
            ' Traced from [name _ date _]: mode is added after index 3, giving [name _ date _
            ' mode]; then removing index 1 and adding a dash after index 0 gives [name - date _
            ' mode].
            addAfter(3, "mode")
            remove(1)
            addAfter(0, "separator_dash")
            list.SelectedIndex = 4
            ' Mode at index 4 moves up to 3 and back down, which leaves the order unchanged.
            Run(f, "BtnMoveUp_Click", f, EventArgs.Empty)
            Assert.Equal(3, list.SelectedIndex)
            Run(f, "BtnMoveDown_Click", f, EventArgs.Empty)
            list.SelectedIndex = 0
            ' The custom-name dialog is answered with a typed name that holds a slash and a
            ' trailing space.
            Answering(Sub() Run(f, "BtnEditCustom_Click", f, EventArgs.Empty), Typing("Intervista/Rossi "))

            ' In the preview the slash has become an underscore, the trailing space is gone, the
            ' date is yyyyMMdd, and mode shows as the localized merged-mode text.
            Dim expected = "Intervista_Rossi-" & Date.Now.ToString("yyyyMMdd") & "_" & Localization.T("FileNaming_Mode_Merged")
            Assert.Equal(expected & ".wav", preview.Text)
            Run(f, "BtnOK_Click", f, EventArgs.Empty)

            ' OK saves the five token ids in order, and the custom name as id:value.
            Assert.Equal("custom_name|separator_dash|date_numeric|separator_underscore|mode", settings.FileNamingPattern)
            Assert.Equal("custom_name:Intervista_Rossi", settings.FileNamingCustomValues)
            ' A one-second recording from a new main window is named by that pattern.
            Assert.Equal(expected & ".wav", Path.GetFileName(Assert.Single(Record(NewForm(), 1))))
        End Using
    End Sub

    <Fact>
    Public Sub NamingWindowOkSaysSoWhenTheSettingsCannotBeWritten()
        ' The settings file is a folder: the settings cannot be written.
        Dim provider = settings.Providers.Cast(Of Configuration.SettingsProvider)().Single()
        ' The provider's private _settingsPath is redirected to a folder of the same name, so
        ' writing the file fails; the Finally puts the old path back.
        Dim config = Field(Of String)(provider, "_settingsPath")
        SetField(provider, "_settingsPath", Directory.CreateDirectory(Path.Combine(work, "user.config")).FullName)
        Try
            Using f As New FormFileNaming()
                f.Show()
                ' OK must open exactly one message box, whose text begins like Msg_ErrSaveSettings
                ' formatted with an empty argument.
                Dim box = Assert.Single(Answering(Sub() Field(Of Button)(f, "btnOK").PerformClick()))
                Assert.StartsWith(Localization.T("Msg_ErrSaveSettings", ""), BoxText(box))
            End Using
        Finally
            SetField(provider, "_settingsPath", config)
        End Try
    End Sub

    <Fact>
    Public Sub InputModeChosenInMainWindowReachesPreviewAndExport()
        ' There is one sine per channel: 440 Hz on the left and 1320 Hz on the right.
        Environment.SetEnvironmentVariable("STANDIN_MIC1_WAV", Tone("mic.wav", 440, 1320))
        settings.MicInputMode = "Mono"
        Dim form = NewForm()
        Dim mode = Field(Of ComboBox)(form, "cboInputMode")

        ' Choosing index 1 in the main window saves Stereo at once.
        mode.SelectedIndex = 1
        Assert.Equal("Stereo", New MiriLor.My.MySettings().MicInputMode)
        Preview(form, Sub() Pump(1000))
        Dim exported = Assert.Single(Record(form, 1))
        ' In Stereo, both the speakers' file and the export keep the channels apart: 440 Hz only
        ' on channel 0 and 1320 Hz only on channel 1.
        For Each f In {speakers, exported}
            Assert.InRange(Level(f, 440, 0.5, 0.9, 0), 0.1, 1.0)
            Assert.True(Level(f, 1320, 0.5, 0.9, 0) < 0.02, f)
            Assert.InRange(Level(f, 1320, 0.5, 0.9, 1), 0.1, 1.0)
            Assert.True(Level(f, 440, 0.5, 0.9, 1) < 0.02, f)
        Next

        ' In Mono, each output channel holds both input tones.
        mode.SelectedIndex = 0
        Assert.Equal("Mono", New MiriLor.My.MySettings().MicInputMode)
        Preview(form, Sub() Pump(1000))
        exported = Assert.Single(Record(form, 1))
        For Each f In {speakers, exported}
            For channel = 0 To 1
                Assert.InRange(Level(f, 440, 0.5, 0.9, channel), 0.05, 1.0)
                Assert.InRange(Level(f, 1320, 0.5, 0.9, channel), 0.05, 1.0)
            Next
        Next
    End Sub

    <Fact>
    Public Sub PreviewMeterShowsLoopbackLevelWithoutTakingItsSamples()
        settings.EnableLoopbackInMonitor = True
        Environment.SetEnvironmentVariable("STANDIN_LOOPBACK_WAV", Tone("system.wav", 660))
        Dim form = NewForm()
        Dim shown = ""
        Preview(form, Sub()
                          Pump(1500)
                          shown = Field(Of Label)(form, "lblLoopLevel").Text
                      End Sub)

        ' The reading matches the tone's RMS level: a sine with a 0.25 peak has an RMS of 0.25/√2
        ' ≈ 0.177, about -15.05 dBFS, and the pattern allows either decimal separator.
        Assert.Matches("\(-15[.,]\d dBFS\)", shown)
        ' Reading the meter must not take samples away from the loopback, so channel 0 of the
        ' speakers' file has under 1% silent 1 ms blocks.
        Assert.True(Gaps(speakers, 0) < 0.01, "dropouts in the loopback")
    End Sub

    ''' <summary>Ducking on the loopback: the background (left only) ducks, the loopback (alone on the right) plays whole.</summary>
    <Fact>
    Public Sub BackgroundDuckedUnderLoopbackLeavesLoopbackWhole()
        settings.EnableLoopbackInMonitor = True
        settings.DuckingEnabled = True
        settings.DuckingIncludeLoopback = True
        Environment.SetEnvironmentVariable("STANDIN_LOOPBACK_WAV", Tone("system.wav", 660))
        Dim form = NewForm()
        settings.BgFilePath = Tone("bg.wav", 880, 0)

        Preview(form, Sub() Pump(1500))

        ' Ducked, the background stays under 0.1 while the loopback plays, and channel 1, where
        ' the loopback is alone, has no dropouts.
        Assert.True(Level(speakers, 880, 0.6, 1.4) < 0.1, "ducking")
        Assert.True(Gaps(speakers, 1) < 0.01, "dropouts in the loopback")
    End Sub

    <Fact>
    Public Sub LoopedEmptyBackgroundLeavesPreviewPlaying()
        settings.BgLoop = True
        Environment.SetEnvironmentVariable("STANDIN_MIC1_WAV", Tone("mic.wav", 440))
        Dim form = NewForm()
        ' WriteTone with 0 seconds gives a background file with no samples; looped, it must not
        ' end the preview, so the mic still plays.
        settings.BgFilePath = WriteTone(Path.Combine(work, "empty.wav"), 0, 0.25, {880})

        Preview(form, Sub() Pump(1000))

        Assert.InRange(Level(speakers, 440, 0.5, 0.9), 0.1, 1.0)
    End Sub

    <Fact>
    Public Sub FailedPreviewStartLeavesNoMonitorBehind()
        ' The capture in stubs loads this file when recording starts, and the missing file makes
        ' that start fail.
        Environment.SetEnvironmentVariable("STANDIN_MIC1_WAV", Path.Combine(work, "missing.wav"))
        Dim form = NewForm()
        ' VB keeps an event's handlers in a hidden field named after the event plus Event;
        ' counting its invocation list (0 when null) before and after shows the failed start left
        ' no FxSettingsChanged handler behind.
        Dim handlers = Function() If(DirectCast(GetType(FxLiveBus).GetField("FxSettingsChangedEvent", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), [Delegate])?.GetInvocationList().Length, 0)
        Dim before = handlers()

        Dim box = Assert.Single(Answering(Sub() Press(form, Keys.Control Or Keys.U)))

        Assert.Contains("missing.wav", BoxText(box))
        Assert.Equal(before, handlers())
    End Sub

    ' ---------------------------------------------------------------- rules under the jobs

    <Fact>
    Public Sub MonitorTurnsMonoDeviceIntoStereoAt48kInStereoMode()
        ' A 44.1 kHz mono float source holds 4410 samples, 0.1 s of 440 Hz at 0.25; with ReadFully
        ' False it returns only what it holds instead of padding with silence.
        Dim source As New BufferedWaveProvider(WaveFormat.CreateIeeeFloatWaveFormat(44100, 1)) With {.ReadFully = False}
        Dim samples = Enumerable.Range(0, 4410).Select(Function(i) CSng(0.25 * Math.Sin(2 * Math.PI * 440 * i / 44100))).ToArray()
        Dim bytes(samples.Length * 4 - 1) As Byte
        Buffer.BlockCopy(samples, 0, bytes, 0, bytes.Length)
        source.AddSamples(bytes, 0, bytes.Length)

        ' NormalizeToFloat48kStereo is called by reflection in Stereo mode on a fresh monitor.
        Dim normalized = DirectCast(Run(New RealTimeMonitor(), "NormalizeToFloat48kStereo", source, "Stereo"), ISampleProvider)

        Assert.Equal(2, normalized.WaveFormat.Channels)
        Assert.Equal(48000, normalized.WaveFormat.SampleRate)
        ' 4800 floats are 2400 stereo frames, 50 ms at 48 kHz, and more than 2000 read shows that
        ' the converted stream delivers data.
        Dim out(4799) As Single
        Dim read = normalized.Read(out, 0, out.Length)
        Assert.True(read > 2000)
        Assert.True(out.Take(read).Any(Function(v) Math.Abs(v) > 0.2F))
        ' Each frame's left and right samples are equal, so the mono channel was copied to both
        ' sides.
        For i = 0 To read - 2 Step 2
            Assert.Equal(out(i), out(i + 1))
        Next
    End Sub

    ' ---------------------------------------------------------------- helpers

    ''' <summary>Ctrl+U starts the preview, during runs, Ctrl+U stops it (the speakers' file is then written). No message box may open.</summary>
    Private Shared Sub Preview(form As Form1, during As Action)
        ' Both Ctrl+U presses go through the main window; the boxes are mapped to their texts so
        ' that a failure shows what was said.
        Assert.Empty(Answering(Sub()
                                   Assert.True(Press(form, Keys.Control Or Keys.U))
                                   Assert.True(Field(Of RealTimeMonitor)(form, "rtMon").IsActive)
                                   during()
                                   Press(form, Keys.Control Or Keys.U)
                               End Sub).Select(AddressOf BoxText))
    End Sub

    ''' <summary>Share of the 1 ms blocks from 0.5 to 1.4 s that are silent in one channel.</summary>
    Private Shared Function Gaps(file As String, channel As Integer) As Double
        ' all holds interleaved samples, so frame i of the channel is at i * ch + channel; blocks
        ' run from 500 to 1399 ms, 900 in all, and at 48 kHz block 500 covers frames 24000 to
        ' 24047, counting as silent when its peak stays under 0.01.
        Dim ch, rate As Integer
        Dim all = Samples(file, ch, rate)
        Dim blocks = Enumerable.Range(500, 900).Select(Function(b) Enumerable.Range(b * rate \ 1000, rate \ 1000).Max(Function(i) Math.Abs(all(i * ch + channel))))
        Return blocks.Count(Function(m) m < 0.01) / blocks.Count()
    End Function

    ''' <summary>3 s of 16-bit 48 kHz, one sine (amplitude 0.25) per channel.</summary>
    Private Function Tone(name As String, ParamArray hz() As Double) As String
        Return WriteTone(Path.Combine(work, name), 3, 0.25, hz)
    End Function

End Class
