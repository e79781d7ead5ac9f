Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports NAudio.CoreAudioApi
Imports NAudio.Wave

''' <summary>
''' Live monitor, channel strip, settings window, file-naming window and input mode, driven the way
''' the main window drives them, on tones played by the stand-in devices.
''' </summary>
Public Class MonitorAndSettingsTests
    Implements IDisposable

    Private ReadOnly S As MiriLor.My.MySettings = MiriLor.My.MySettings.Default
    Private ReadOnly savedSettings As New Dictionary(Of String, Object)
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "mirilor-monitor-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly speakers As String = Path.Combine(dir, "speakers.wav")
    Private ReadOnly devices As New MMDeviceEnumerator()

    Public Sub New()
        Directory.CreateDirectory(dir)
        For Each p As Configuration.SettingsProperty In S.Properties
            savedSettings(p.Name) = S(p.Name)
        Next
        ' Plain starting point: no effects, fades, background or loopback unless a test asks.
        S.Fx_Mic_Enable = False : S.FadeInEnabled = False : S.FadeOutEnabled = False
        S.BgFilePath = "" : S.EnableLoopbackInMonitor = False : S.AutoMuteMicWithBackground = False
        S.LastFormat = "WAV" : S.LastMode = "Merged" : S.PreviewLatencyMs = 50
        Environment.SetEnvironmentVariable("STANDIN_SPEAKERS_WAV", speakers)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each kv In savedSettings
            S(kv.Key) = kv.Value
        Next
        S.Save()
        For Each v In {"STANDIN_MIC1_WAV", "STANDIN_MIC2_WAV", "STANDIN_LOOPBACK_WAV", "STANDIN_SPEAKERS_WAV"}
            Environment.SetEnvironmentVariable(v, Nothing)
        Next
        Try : Directory.Delete(dir, True) : Catch : End Try
        ' A session whose export failed would be offered for recovery by the next main window.
        For Each session In Directory.GetDirectories(Path.GetTempPath(), "MiriLor_*_" & Process.GetCurrentProcess().Id)
            Try : Directory.Delete(session, True) : Catch : End Try
        Next
    End Sub

    ' ---------------------------------------------------------------- jobs

    <Fact>
    Public Sub PreviewPlaysMicExtraMicLoopbackAndBackgroundOnTheSpeakers()
        S.MicInputMode = "Mono"
        S.EnableLoopbackInMonitor = True
        S.BgFilePath = Tone("bg.wav", 3, 880)
        S.BgOffsetMs = 500
        Environment.SetEnvironmentVariable("STANDIN_MIC1_WAV", Tone("mic.wav", 3, 440))
        Environment.SetEnvironmentVariable("STANDIN_MIC2_WAV", Tone("mic2.wav", 3, 1000))
        Environment.SetEnvironmentVariable("STANDIN_LOOPBACK_WAV", Tone("system.wav", 3, 660))
        Dim extra As New MultiMicConfiguration() With {.IsEnabled = True}
        extra.AddMic(New AdditionalMicConfig(Mic(1).ID, Mic(1).FriendlyName) With {.IsEnabled = True})

        Dim monitor = StartPreview(extra)
        Thread.Sleep(1500)
        monitor.StopMonitor()

        For Each hz In {440, 1000, 660, 880}
            AssertLevel(speakers, 0, hz, 0.6, 1.4, atLeast:=0.05)
        Next
        ' The background starts after its offset.
        AssertLevel(speakers, 0, 880, 0.0, 0.4, below:=0.03)
    End Sub

    <Fact>
    Public Sub ChannelStripChangesReachRunningPreviewAndNextExport()
        Environment.SetEnvironmentVariable("STANDIN_MIC1_WAV", Tone("mic.wav", 3, 440))
        Dim clock = Stopwatch.StartNew()
        Dim monitor = StartPreview()
        Dim gatedAt As Double
        Using strip As New FormChannelStrip()
            strip.Show()
            Thread.Sleep(700)
            ' Presets -> Podcast, then the gate threshold raised to 0 dBFS shuts the mic.
            Field(Of ContextMenuStrip)(strip, "cmsPresets").Items(1).PerformClick()
            Thread.Sleep(400)
            Field(Of NumericUpDown)(strip, "numGateThreshold").Value = 0
            gatedAt = clock.Elapsed.TotalSeconds
            Thread.Sleep(1000)
        End Using
        monitor.StopMonitor()

        AssertLevel(speakers, 0, 440, 0.2, 0.6, atLeast:=0.1)
        AssertLevel(speakers, 0, 440, gatedAt + 0.5, gatedAt + 0.9, below:=0.03)
        Dim reread As New MiriLor.My.MySettings()
        Assert.True(reread.Fx_Mic_Enable AndAlso reread.Fx_Mic_Gate_Enable)
        Assert.Equal(0, reread.Fx_Mic_Gate_ThresholdDb)
        Assert.Equal(4D, reread.Fx_Mic_Comp_Ratio)

        Dim exported = Record(1.2)
        AssertLevel(exported, 0, 440, 0.5, 1.0, below:=0.03)
    End Sub

    <Fact>
    Public Sub SettingsWindowLoadsEveryTabAndSavesEachChangeAtOnce()
        S.BgOffsetMs = 1200 : S.RecBgGainPercent = 70 : S.DuckingEnabled = True : S.Verbosity = "Dettagliata"
        S.FadeOutMs = 900 : S.EnableLoopbackInMonitor = True : S.PreviewLatencyMs = 100
        S.MinimizeToTrayOnClose = False : S.EnableGlobalShortcuts = True : S.MonitorOutputDeviceId = ""
        S.Save()
        Dim bg = Tone("bg.wav", 1, 880)
        Dim launcher = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Startup), "MiriLor_Launcher.vbs")

        Using f As New FormSettings()
            ' Loaded from the settings.
            Assert.Equal(1200D, Field(Of NumericUpDown)(f, "numOffset").Value)
            Assert.Equal(70D, Field(Of NumericUpDown)(f, "numVol").Value)
            Assert.True(Field(Of CheckBox)(f, "chkDucking").Checked)
            Assert.Equal(1, Field(Of ComboBox)(f, "cboVerb").SelectedIndex)
            Assert.Equal(900D, Field(Of NumericUpDown)(f, "numFadeOut").Value)
            Assert.True(Field(Of CheckBox)(f, "chkIncludeLoop").Checked)
            Assert.Equal(19, Field(Of TrackBar)(f, "sldPreviewLatency").Value)

            ' One change per tab, as a user makes them.
            Field(Of CheckBox)(f, "chkMinimizeToTray").Checked = True
            Field(Of CheckBox)(f, "chkStartInTrayManual").Checked = True
            Field(Of CheckBox)(f, "chkAutoStartWindows").Checked = True
            Assert.True(File.Exists(launcher))
            Assert.Contains(Application.ExecutablePath & """ & Chr(34) & "" /autostart""", File.ReadAllText(launcher))
            Field(Of CheckBox)(f, "chkAutoStartWindows").Checked = False
            Assert.False(File.Exists(launcher))
            Field(Of TextBox)(f, "txtFile").Text = bg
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
            outs.SelectedIndex = -1 : outs.SelectedIndex = 0
            Field(Of TrackBar)(f, "sldPreviewLatency").Value = 30
            AnswerNextDialog()
            Run(f, "BtnApplyLatency_Click", f, EventArgs.Empty)
            AnswerNextDialog()
            Run(f, "BtnTestLatency_Click", f, EventArgs.Empty)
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
        Assert.Equal(Speaker.ID, r.MonitorOutputDeviceId)
        Assert.Equal(153, r.PreviewLatencyMs)
        Assert.False(r.EnableGlobalShortcuts)
    End Sub

    <Fact>
    Public Sub NamingWindowEditsPatternAndNextRecordingIsNamedByIt()
        Environment.SetEnvironmentVariable("STANDIN_MIC1_WAV", Tone("mic.wav", 2, 440))
        S.FileNamingPattern = "" : S.FileNamingCustomValues = ""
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
            addAfter(3, "mode")
            remove(1)
            addAfter(0, "separator_dash")
            list.SelectedIndex = 4
            Run(f, "BtnMoveUp_Click", f, EventArgs.Empty)
            Assert.Equal(3, list.SelectedIndex)
            Run(f, "BtnMoveDown_Click", f, EventArgs.Empty)
            list.SelectedIndex = 0
            AnswerNextDialog("Intervista/Rossi ")
            Run(f, "BtnEditCustom_Click", f, EventArgs.Empty)

            Dim expected = "Intervista_Rossi-" & Date.Now.ToString("yyyyMMdd") & "_" & Localization.T("FileNaming_Mode_Merged")
            Assert.Equal(expected & ".wav", preview.Text)
            Run(f, "BtnOK_Click", f, EventArgs.Empty)

            Assert.Equal("custom_name|separator_dash|date_numeric|separator_underscore|mode", S.FileNamingPattern)
            Assert.Equal("custom_name:Intervista_Rossi", S.FileNamingCustomValues)
            Assert.Equal(expected & ".wav", Path.GetFileName(Record(1)))
        End Using
    End Sub

    <Fact>
    Public Sub InputModeChosenInMainWindowReachesPreviewAndExport()
        Environment.SetEnvironmentVariable("STANDIN_MIC1_WAV", Tone("mic.wav", 3, 440, 1320))
        Using main As New Form1()
            Run(main, "PopulateInputModeCombo")
            Dim mode = Field(Of ComboBox)(main, "cboInputMode")

            mode.SelectedIndex = 1
            Assert.Equal("Stereo", New MiriLor.My.MySettings().MicInputMode)
            Dim monitor = StartPreview()
            Thread.Sleep(1000)
            monitor.StopMonitor()
            Dim exported = Record(1)
            For Each f In {speakers, exported}
                AssertLevel(f, 0, 440, 0.5, 0.9, atLeast:=0.1)
                AssertLevel(f, 0, 1320, 0.5, 0.9, below:=0.02)
                AssertLevel(f, 1, 1320, 0.5, 0.9, atLeast:=0.1)
                AssertLevel(f, 1, 440, 0.5, 0.9, below:=0.02)
            Next

            mode.SelectedIndex = 0
            Assert.Equal("Mono", New MiriLor.My.MySettings().MicInputMode)
            monitor = StartPreview()
            Thread.Sleep(1000)
            monitor.StopMonitor()
            exported = Record(1)
            For Each f In {speakers, exported}
                For channel = 0 To 1
                    AssertLevel(f, channel, 440, 0.5, 0.9, atLeast:=0.05)
                    AssertLevel(f, channel, 1320, 0.5, 0.9, atLeast:=0.05)
                Next
            Next
        End Using
    End Sub

    ' ---------------------------------------------------------------- rules under the jobs

    <Fact>
    Public Sub MonitorTurnsMonoDeviceIntoStereoAt48kInStereoMode()
        Dim source As New BufferedWaveProvider(WaveFormat.CreateIeeeFloatWaveFormat(44100, 1)) With {.ReadFully = False}
        Dim samples = Enumerable.Range(0, 4410).Select(Function(i) CSng(0.25 * Math.Sin(2 * Math.PI * 440 * i / 44100))).ToArray()
        Dim bytes(samples.Length * 4 - 1) As Byte
        Buffer.BlockCopy(samples, 0, bytes, 0, bytes.Length)
        source.AddSamples(bytes, 0, bytes.Length)

        Dim normalized = DirectCast(Run(New RealTimeMonitor(), "NormalizeToFloat48kStereo", source, "Stereo"), ISampleProvider)

        Assert.Equal(2, normalized.WaveFormat.Channels)
        Assert.Equal(48000, normalized.WaveFormat.SampleRate)
        Dim out(4799) As Single
        Dim read = normalized.Read(out, 0, out.Length)
        Assert.True(read > 2000)
        Assert.True(out.Take(read).Any(Function(v) Math.Abs(v) > 0.2F))
        For i = 0 To read - 2 Step 2
            Assert.Equal(out(i), out(i + 1))
        Next
    End Sub

    ' ---------------------------------------------------------------- helpers

    Private ReadOnly Property Mic(index As Integer) As MMDevice
        Get
            Return devices.EnumerateAudioEndPoints(DataFlow.Capture, DeviceState.Active)(index)
        End Get
    End Property

    Private ReadOnly Property Speaker As MMDevice
        Get
            Return devices.GetDefaultAudioEndpoint(DataFlow.Render, Role.Multimedia)
        End Get
    End Property

    ''' <summary>Starts the monitor the way Form1.TogglePreviewUI does.</summary>
    Private Function StartPreview(Optional extraMics As MultiMicConfiguration = Nothing) As RealTimeMonitor
        Dim bgPath = S.BgFilePath
        If String.IsNullOrWhiteSpace(bgPath) OrElse Not File.Exists(bgPath) Then bgPath = Nothing
        Dim monitor As New RealTimeMonitor()
        monitor.StartMonitor(Mic(0), Speaker, bgPath, S.PreviewLatencyMs, extraMics)
        monitor.RefreshGainsFromSettings()
        monitor.SetMicMute(False) : monitor.SetLoopMute(False) : monitor.SetBgMute(False)
        Return monitor
    End Function

    ''' <summary>Records WAV, merged, the way Form1's start and stop buttons drive the engine; returns the file made.</summary>
    Private Function Record(seconds As Double) As String
        Dim outDir = Path.Combine(dir, "rec-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(outDir)
        Dim engine As New AudioEngine()
        Dim done As New ManualResetEventSlim()
        engine.SetRecordingGains(S.RecMicGainPercent, S.RecLoopGainPercent)
        engine.StartRecording(Mic(0), Speaker, outDir, "WAV", SaveMode.Merged, 0)
        Try
            Thread.Sleep(CInt(seconds * 1000))
        Finally
            engine.StopRecording(Nothing, Nothing, Sub() done.Set())
            Assert.True(done.Wait(30000), "export did not finish")
        End Try
        Return Directory.GetFiles(outDir).Single()
    End Function

    ''' <summary>A 16-bit 48 kHz WAV with one sine (amplitude 0.25) per channel.</summary>
    Private Function Tone(name As String, seconds As Double, ParamArray hz() As Double) As String
        Dim p = Path.Combine(dir, name)
        Using w As New WaveFileWriter(p, New WaveFormat(48000, 16, hz.Length))
            For i = 0 To CInt(seconds * 48000) - 1
                For Each f In hz
                    w.WriteSample(CSng(0.25 * Math.Sin(2 * Math.PI * f * i / 48000)))
                Next
            Next
        End Using
        Return p
    End Function

    ''' <summary>
    ''' Amplitude of one frequency in one channel of a WAV between two times: the largest Goertzel
    ''' amplitude over its 50 ms blocks, so a dropout on a loaded machine does not hide a tone.
    ''' </summary>
    Private Shared Function Level(file As String, channel As Integer, hz As Double, fromS As Double, toS As Double) As Double
        Using r As New WaveFileReader(file)
            Dim sp = r.ToSampleProvider()
            Dim ch = sp.WaveFormat.Channels, rate = sp.WaveFormat.SampleRate
            Dim all As New List(Of Single)
            Dim chunk(9599) As Single
            Dim n = sp.Read(chunk, 0, chunk.Length)
            While n > 0
                all.AddRange(chunk.Take(n))
                n = sp.Read(chunk, 0, chunk.Length)
            End While
            Dim block = rate \ 20, best = 0.0
            Dim last = Math.Min(CInt(toS * rate), all.Count \ ch)
            For first = CInt(fromS * rate) To last - block Step block
                Dim k = 2 * Math.Cos(2 * Math.PI * hz / rate), s1 = 0.0, s2 = 0.0
                For i = first To first + block - 1
                    Dim s0 = all(i * ch + channel) + k * s1 - s2
                    s2 = s1 : s1 = s0
                Next
                best = Math.Max(best, 2 * Math.Sqrt(Math.Max(0, s1 * s1 + s2 * s2 - k * s1 * s2)) / block)
            Next
            Return best
        End Using
    End Function

    Private Shared Sub AssertLevel(file As String, channel As Integer, hz As Double, fromS As Double, toS As Double,
                                   Optional atLeast As Double = 0, Optional below As Double = Double.MaxValue)
        Dim v = Level(file, channel, hz, fromS, toS)
        Assert.True(v >= atLeast AndAlso v < below, $"{Path.GetFileName(file)}, channel {channel}, {hz} Hz, {fromS:0.00}-{toS:0.00} s: {v:0.000}")
    End Sub

    ''' <summary>Answers the next modal dialog as a user would: types the text, if any, and presses its default button.</summary>
    Private Shared Sub AnswerNextDialog(Optional text As String = Nothing)
        Dim t As New System.Windows.Forms.Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               Dim dlg = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Modal)
                               If dlg Is Nothing Then Return
                               t.Stop()
                               Dim box = dlg.Controls.OfType(Of TextBox)().FirstOrDefault()
                               If box IsNot Nothing AndAlso text IsNot Nothing Then box.Text = text
                               If dlg.AcceptButton IsNot Nothing Then dlg.AcceptButton.PerformClick() Else dlg.Close()
                           End Sub
        t.Start()
    End Sub

End Class
