Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Imports Newtonsoft.Json

''' <summary>
''' Record, pause, stop and export through the stand-in devices, driven as the main window drives
''' AudioEngine (BtnAvvia_Click / BtnStop_Click) or through the window's own handlers.
''' Tones: main mic 440 Hz, loopback 880 Hz, second mic 1320 Hz, background 220 Hz.
''' </summary>
Public Class RecordingTests
    Implements IDisposable

    Private Shared ReadOnly S As MiriLor.My.MySettings = MiriLor.My.MySettings.Default
    Private Shared ReadOnly Devices As New MMDeviceEnumerator()
    Private Shared ReadOnly Mic2Config As String = "{0.0.1.00000000}.{standin-mic-2}|Microphone 2 (stand-in)|50|False|0|True"

    Private root As String
    Private inDir As String
    Private outDir As String
    Private ReadOnly started As New List(Of AudioEngine)

    ''' <summary>
    ''' No session outlives its test: a live or still-exporting one keeps a temp folder that the
    ''' next start would offer for recovery, and a start in the same second would share it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each e In started
            If e.IsRecording Then e.ForceStop()
            PumpUntil(Function() Not Field(Of Boolean)(e, "stopping"), 20)
        Next
        For Each v In {"STANDIN_MIC1_WAV", "STANDIN_MIC2_WAV", "STANDIN_LOOPBACK_WAV"}
            Environment.SetEnvironmentVariable(v, Nothing)
        Next
        Try : Directory.Delete(root, True) : Catch : End Try
    End Sub

    ' ---------- jobs ----------

    <Fact>
    Public Sub MergedExportHoldsMicAndLoopAtRecGainsNamedByPatternWithClashSuffix()
        Prepare(mic1:=440, loopHz:=880)
        S.RecMicGainPercent = 50
        S.RecLoopGainPercent = 120
        S.FileNamingPattern = "custom_name"
        S.FileNamingCustomValues = "custom_name:Take"
        File.WriteAllText(Path.Combine(outDir, "Take.wav"), "")

        Record(New AudioEngine(), "WAV", SaveMode.Merged, 1.2)

        Dim outFile = Path.Combine(outDir, "Take (2).wav")
        Assert.Equal(0, New FileInfo(Path.Combine(outDir, "Take.wav")).Length)
        Assert.InRange(Amp(outFile, 440), 0.22, 0.28)
        Assert.InRange(Amp(outFile, 880), 0.54, 0.66)
    End Sub

    <Fact>
    Public Sub SeparateExportWritesMicMic2LoopAndBgFiles()
        Prepare(mic1:=440, loopHz:=880, mic2:=1320)
        S.RecLoopGainPercent = 50
        S.RecBgGainPercent = 80
        S.BgFilePath = Tone(220, 3, 44100)
        S.FileNamingPattern = "custom_name"
        S.FileNamingCustomValues = "custom_name:Sep"

        Record(New AudioEngine(), "WAV", SaveMode.Separate, 1.2, EnabledMultiMic())

        Dim expected = {("Sep_MIC.wav", 440, 0.5), ("Sep_MIC2.wav", 1320, 0.25), ("Sep_LOOP.wav", 880, 0.25), ("Sep_BG.wav", 220, 0.4)}
        Assert.Equal(expected.Select(Function(x) x.Item1).OrderBy(Function(x) x), Directory.GetFiles(outDir).Select(AddressOf Path.GetFileName).OrderBy(Function(x) x))
        For Each e In expected
            Dim f = Path.Combine(outDir, e.Item1)
            Assert.InRange(Amp(f, e.Item2), e.Item3 * 0.85, e.Item3 * 1.15)
            For Each other In {220, 440, 880, 1320}.Where(Function(hz) hz <> e.Item2)
                Assert.True(Amp(f, other) < 0.01, $"{e.Item1} holds {other} Hz")
            Next
        Next
    End Sub

    <Fact>
    Public Sub EveryCompressedFormatIsEncodedByFfmpegAtTheChosenBitrate()
        Prepare()
        Dim check = FFmpegManager.ValidateFFmpeg()
        Assert.True(check.IsValid, check.ErrorMessage)
        Assert.Equal(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ffmpeg.exe"), check.FoundPath)

        Dim engine As New AudioEngine()
        For Each f In {("MP3", 128, ".mp3", "Audio: mp3", "128 kb/s"), ("AAC", 160, ".m4a", "Audio: aac", ""), ("WMA", 64, ".wma", "Audio: wmav2", "64 kb/s"),
                       ("OPUS", 96, ".opus", "Audio: opus", ""), ("AC3", 96, ".ac3", "Audio: ac3", "96 kb/s"), ("FLAC", 0, ".flac", "Audio: flac", "")}
            ' Float 48 kHz stereo inputs, as the captures write them; the export deletes its inputs.
            Dim mic = FloatTone(440, "mic.wav"), lp = FloatTone(880, "loop.wav")
            Dim files = engine.ExportMergedFromDisk(mic, lp, outDir, f.Item1, f.Item2, Nothing, Nothing)

            Dim outFile = Assert.Single(files)
            Assert.Equal(f.Item3, Path.GetExtension(outFile))
            Dim probe = Ffmpeg($"-hide_banner -i ""{outFile}""")
            Assert.Contains(f.Item4, probe)
            Assert.Contains("48000 Hz, stereo", probe)
            If f.Item5 <> "" Then Assert.Contains(f.Item5, probe)
            Dim decoded = Path.Combine(inDir, "decoded.wav")
            Ffmpeg($"-y -loglevel error -i ""{outFile}"" -ar 48000 -ac 2 -c:a pcm_s16le ""{decoded}""")
            Assert.InRange(Duration(decoded), 0.95, 1.15)
            Assert.InRange(Amp(decoded, 440), 0.4, 0.6)
            Assert.InRange(Amp(decoded, 880), 0.4, 0.6)
        Next
    End Sub

    <Fact>
    Public Sub PausedTimeIsLeftOutOfTheFile()
        Prepare(mic1:=440, loopHz:=880)
        Dim engine As New AudioEngine()
        Start(engine, "WAV", SaveMode.Merged)
        Thread.Sleep(600)
        Assert.True(engine.TogglePause())
        Thread.Sleep(1200)
        Assert.False(engine.TogglePause())
        Thread.Sleep(600)
        StopAndWait(engine)

        Dim outFile = Assert.Single(Directory.GetFiles(outDir))
        Assert.InRange(Duration(outFile), 1.0, 1.6)
        Assert.InRange(Amp(outFile, 440, 0.1, 0.4), 0.4, 0.6)
    End Sub

    <Fact>
    Public Sub MuteAndGainChangesDuringRecordingReachTheFile()
        Prepare(mic1:=440, loopHz:=880)
        Using form = NewMainWindow()
            Dim engine = Field(Of AudioEngine)(form, "engine")
            NoDialogsWhile(form, Sub()
                                     Start(engine, "WAV", SaveMode.Merged)
                                     Thread.Sleep(500)
                                     Field(Of CheckBox)(form, "chkMuteMic").Checked = True
                                     Thread.Sleep(500)
                                     Run(form, "ExecuteShortcutAction", "MuteMic")
                                     Field(Of NumericUpDown)(form, "numRecLoopGain").Value = 50
                                     Thread.Sleep(500)
                                     StopAndWait(engine)
                                 End Sub)
        End Using

        Dim outFile = Assert.Single(Directory.GetFiles(outDir))
        Assert.InRange(Amp(outFile, 440, 0.1, 0.3), 0.4, 0.6)
        Assert.InRange(Amp(outFile, 880, 0.1, 0.3), 0.4, 0.6)
        Assert.True(Amp(outFile, 440, 0.65, 0.2) < 0.02, "mic muted by the check box")
        Assert.InRange(Amp(outFile, 880, 0.65, 0.2), 0.4, 0.6)
        Assert.InRange(Amp(outFile, 440, 1.15, 0.2), 0.4, 0.6)
        Assert.InRange(Amp(outFile, 880, 1.15, 0.2), 0.2, 0.3)
        Assert.False(S.MuteMicDefault)
        Assert.Equal(50, S.RecLoopGainPercent)
    End Sub

    <Fact>
    Public Sub BackgroundMp3IsMixedLoopedAfterItsOffsetAndDuckedUnderTheVoice()
        Prepare(mic1:=440)
        Dim bgWav = Tone(220, 1, 44100)
        S.BgFilePath = Path.ChangeExtension(bgWav, ".mp3")
        Ffmpeg($"-y -loglevel error -i ""{bgWav}"" -c:a libmp3lame -b:a 192k ""{S.BgFilePath}""")
        S.BgLoop = True
        S.BgOffsetMs = 300
        S.RecBgGainPercent = 60
        S.DuckingEnabled = True
        S.DuckingThresholdDb = -30
        S.DuckingAttenuationDb = -12

        Dim engine As New AudioEngine()
        Start(engine, "WAV", SaveMode.Merged)
        Thread.Sleep(1000)
        engine.SetMicMute(True)
        Thread.Sleep(1200)
        StopAndWait(engine)

        ' 0-0.3 s offset, 0.3-1.3 s first pass under the voice, 1.3-1.6 s offset again, then the
        ' second pass with the mic muted.
        Dim outFile = Assert.Single(Directory.GetFiles(outDir))
        Assert.True(Amp(outFile, 220, 0.02, 0.22) < 0.02, "offset")
        Assert.InRange(Amp(outFile, 220, 0.5, 0.4), 0.05, 0.1)
        Assert.InRange(Amp(outFile, 220, 1.7, 0.3), 0.25, 0.32)
    End Sub

    <Fact>
    Public Sub FadesSoftStopAndChannelStripShapeTheExport()
        Prepare(mic1:=440, loopHz:=880)
        S.FadeInEnabled = True
        S.FadeInMs = 400
        S.FadeOutEnabled = True
        S.FadeOutMs = 400
        S.FadeOutSoftStop = True
        S.Fx_Mic_Enable = True
        S.Fx_Mic_Comp_Enable = True
        S.Fx_Mic_Comp_ThresholdDb = -24
        S.Fx_Mic_Comp_Ratio = 4D
        S.Fx_Master_Limiter_ThresholdDb = -12

        Record(New AudioEngine(), "WAV", SaveMode.Merged, 1.2)

        Dim outFile = Assert.Single(Directory.GetFiles(outDir))
        Dim len = Duration(outFile)
        Assert.InRange(len, 1.5, 1.9)
        Dim mid880 = Amp(outFile, 880, 0.6, 0.3)
        Assert.True(Amp(outFile, 880, 0, 0.05) < mid880 * 0.3, "fade-in")
        Assert.True(Amp(outFile, 880, len - 0.05, 0.05) < mid880 * 0.3, "fade-out")
        Assert.True(Amp(outFile, 440, 0.6, 0.3) < mid880 * 0.5, "mic compressor")
        Assert.True(Peak(outFile) < 0.27, "master limiter")
    End Sub

    <Fact>
    Public Sub ExtraMicrophoneIsMixedIntoTheMergedExportAtItsGain()
        Prepare(mic1:=440, mic2:=1320)
        Record(New AudioEngine(), "WAV", SaveMode.Merged, 1.2, EnabledMultiMic())

        Dim outFile = Assert.Single(Directory.GetFiles(outDir))
        Assert.InRange(Amp(outFile, 440), 0.4, 0.6)
        Assert.InRange(Amp(outFile, 1320), 0.2, 0.3)
    End Sub

    <Fact>
    Public Sub TestRecordingIsPlayedBackOnTheSelectedOutput()
        Prepare(mic1:=440, loopHz:=880)
        Dim speakers = Path.Combine(outDir, "speakers.wav")
        Environment.SetEnvironmentVariable("STANDIN_SPEAKERS_WAV", speakers)
        Try
            Using form = NewMainWindow()
                Dim engine = Field(Of AudioEngine)(form, "engine")
                Dim onTestReady = GetType(Form1).GetMethod("OnTestReady", BindingFlags.NonPublic Or BindingFlags.Instance)
                Dim testDir As String = Nothing
                NoDialogsWhile(form, Sub()
                                         ' As BtnTestRec_Click, with a 1 s test instead of 10 s.
                                         engine.StartTestCapture(Device(DataFlow.Capture), Device(DataFlow.Render), 1, Nothing,
                                                                 Sub(p) form.BeginInvoke(Sub() onTestReady.Invoke(form, New Object() {p})))
                                         testDir = Path.GetDirectoryName(engine.LastTestFilePath)
                                         Assert.True(PumpUntil(Function() File.Exists(speakers) AndAlso Not Directory.Exists(testDir) AndAlso Field(Of Object)(form, "testPlaybackOut") Is Nothing, 15))
                                     End Sub)
            End Using
        Finally
            Environment.SetEnvironmentVariable("STANDIN_SPEAKERS_WAV", Nothing)
        End Try

        Assert.InRange(Duration(speakers), 0.9, 1.3)
        Assert.InRange(Amp(speakers, 440), 0.4, 0.6)
        Assert.InRange(Amp(speakers, 880), 0.4, 0.6)
    End Sub

    <Fact>
    Public Sub KilledRecordingIsOfferedThenRecoveredOrDeleted()
        Prepare(mic1:=440, loopHz:=880, mic1Right:=1320)
        S.MicInputMode = "Mono"
        Dim engine As New AudioEngine()
        Dim crashed As New List(Of RecoveryManager.SessionManifest)
        Try
            Start(engine, "WAV", SaveMode.Merged)
            Thread.Sleep(1200)
            ' What kill -9 leaves: the session folder as it is mid-recording, WAV headers unwritten.
            Dim live = Field(Of String)(engine, "tempDir")
            For i = 1 To 2
                Dim m = JsonConvert.DeserializeObject(Of RecoveryManager.SessionManifest)(File.ReadAllText(Path.Combine(live, ".recovery.json")))
                m.SessionId = Guid.NewGuid().ToString()
                m.TempDirectory = Path.Combine(Path.GetTempPath(), "MiriLor_test_" & m.SessionId)
                Directory.CreateDirectory(m.TempDirectory)
                For Each f In Directory.GetFiles(live, "*.wav")
                    File.Copy(f, Path.Combine(m.TempDirectory, Path.GetFileName(f)))
                Next
                m.TempMicPath = Path.Combine(m.TempDirectory, "mic.wav")
                m.TempLoopPath = Path.Combine(m.TempDirectory, "loop.wav")
                RecoveryManager.SaveManifest(m)
                crashed.Add(m)
            Next
            engine.ForceStop()
            S.MicInputMode = "Stereo"

            Dim ids = crashed.Select(Function(c) c.SessionId).ToList()
            Dim offered = RecoveryManager.FindOrphanedSessions().Where(Function(o) ids.Contains(o.SessionId)).OrderBy(Function(o) ids.IndexOf(o.SessionId)).ToList()
            Assert.Equal(2, offered.Count)
            Using form = NewMainWindow()
                Dim dialogs = CloseDialogsWhile(form, Sub() Run(form, "PerformRecovery", offered(0)))
                Assert.Single(dialogs) ' the success message
                Run(form, "DeleteRecoverySession", offered(1))
            End Using

            ' Named by the default pattern from the session's start time; Mono input mode kept.
            Dim outFile = Assert.Single(Directory.GetFiles(outDir))
            Assert.Equal($"MyRecording_{offered(0).StartTime:yyyyMMdd_HHmmss}.wav", Path.GetFileName(outFile))
            Assert.InRange(Duration(outFile), 1.0, 1.4)
            Assert.InRange(Amp(outFile, 880), 0.35, 0.55)
            Assert.InRange(Amp(outFile, 1320, ch:=0), 0.18, 0.3)
            Assert.All(crashed, Sub(c) Assert.False(Directory.Exists(c.TempDirectory)))
            Assert.DoesNotContain(RecoveryManager.FindOrphanedSessions(), Function(o) ids.Contains(o.SessionId))
        Finally
            For Each c In crashed
                If Directory.Exists(c.TempDirectory) Then Directory.Delete(c.TempDirectory, True)
            Next
        End Try
    End Sub

    <Fact>
    Public Sub SpokenFeedbackOfTheJobsComesOutAsSpeechLines()
        Prepare(mic1:=440, loopHz:=880)
        S.UseSR = True
        Dim said As New StringWriter()
        Dim console0 = Console.Out
        Console.SetOut(TextWriter.Synchronized(said))
        Try
            Using form = NewMainWindow()
                Dim speak = DirectCast(GetType(Form1).GetMethod("SafeSpeak", BindingFlags.NonPublic Or BindingFlags.Instance).CreateDelegate(GetType(Action(Of String)), form), Action(Of String))
                Field(Of ComboBox)(form, "cboFormato").Items.Add("WAV")
                Field(Of ComboBox)(form, "cboFormato").SelectedIndex = 0
                Field(Of TextBox)(form, "txtCartella").Text = outDir
                NoDialogsWhile(form, Sub()
                                         Run(form, "BtnAvvia_Click", Field(Of Button)(form, "btnAvvia"), EventArgs.Empty)
                                         Thread.Sleep(400)
                                         Run(form, "TogglePauseUI")
                                         Run(form, "TogglePauseUI")
                                         Thread.Sleep(400)
                                         Run(form, "BtnStop_Click", Nothing, EventArgs.Empty)
                                         Dim keys = {"Say_RecStarted", "Say_Pause", "Say_Resume", "Say_RecStoppedProcessing", "Say_ExportDone"}
                                         Assert.True(PumpUntil(Function() keys.All(Function(k) said.ToString().Contains("[speech] " & Localization.T(k))), 10), said.ToString())
                                         S.UseSR = False
                                         speak("not spoken")
                                         Thread.Sleep(300)
                                     End Sub)
            End Using
        Finally
            Console.SetOut(console0)
        End Try
        Assert.DoesNotContain("not spoken", said.ToString())
    End Sub

    <Fact>
    Public Sub LevelLabelsShowTheLiveInputLevelsWhileRecording()
        Prepare(mic1:=440)
        S.LastFolder = outDir
        Using form As New Form1()
            form.Show()
            started.Add(Field(Of AudioEngine)(form, "engine"))
            Dim fmt = Localization.T("Lbl_LevelFmt")
            NoDialogsWhile(form, Sub()
                                     Field(Of Button)(form, "btnAvvia").PerformClick()
                                     PumpUntil(Function() False, 1)
                                     Assert.Equal(String.Format(fmt, Localization.T("Lbl_MicLevel"), -6.0F), Field(Of Label)(form, "lblMicLevel").Text)
                                     Assert.Equal(String.Format(fmt, Localization.T("Lbl_LoopLevel"), -90.0F), Field(Of Label)(form, "lblLoopLevel").Text)
                                     Field(Of Button)(form, "btnStop").PerformClick()
                                     PumpUntil(Function() Field(Of Button)(form, "btnAvvia").Enabled, 15)
                                 End Sub)
        End Using
    End Sub

    ' ---------- rules the jobs rest on ----------

    ''' <summary>
    ''' Start comes back (BtnStop_Click's fully-stopped callback) only once the export is written:
    ''' a Start during the export would have its temp folder deleted by the old export's cleanup.
    ''' </summary>
    <Fact>
    Public Sub StartComesBackOnlyAfterTheExportIsWritten()
        Prepare(mic1:=440, loopHz:=880)
        Using form = NewMainWindow()
            Dim cboFormato = Field(Of ComboBox)(form, "cboFormato")
            cboFormato.Items.Add("MP3")
            cboFormato.SelectedIndex = 0
            Field(Of TextBox)(form, "txtCartella").Text = outDir
            Dim btnAvvia = Field(Of Button)(form, "btnAvvia")
            NoDialogsWhile(form, Sub()
                                     Run(form, "BtnAvvia_Click", btnAvvia, EventArgs.Empty)
                                     Assert.False(btnAvvia.Enabled)
                                     Thread.Sleep(1000)
                                     Run(form, "BtnStop_Click", Nothing, EventArgs.Empty)
                                     Assert.True(PumpUntil(Function() btnAvvia.Enabled, 15))
                                     Dim mp3 = Directory.GetFiles(outDir, "*.mp3")
                                     Assert.Single(mp3)
                                     Assert.True(New FileInfo(mp3(0)).Length > 0)
                                 End Sub)
        End Using
    End Sub

    ''' <summary>The recovery offer estimates the length from the temp mic file, which is in the capture format.</summary>
    <Fact>
    Public Sub RecoveryOfferEstimatesTheLengthOfTheRecordedTempFile()
        Prepare(mic1:=440)
        Dim engine As New AudioEngine()
        Start(engine, "WAV", SaveMode.Merged)
        Thread.Sleep(2200)
        Dim live = Field(Of String)(engine, "tempDir")
        Dim m = JsonConvert.DeserializeObject(Of RecoveryManager.SessionManifest)(File.ReadAllText(Path.Combine(live, ".recovery.json")))
        Using dlg As New FormRecovery(m)
            Assert.Contains(" 2 secondi", Field(Of Label)(dlg, "lblMessage").Text)
        End Using
        engine.ForceStop()
    End Sub

    ' ---------- helpers ----------

    ''' <summary>Settings at the values these jobs assume, stand-in sources, fresh folders.</summary>
    Private Sub Prepare(Optional mic1 As Integer = 0, Optional loopHz As Integer = 0, Optional mic2 As Integer = 0, Optional mic1Right As Integer = 0)
        S.RecMicGainPercent = 100 : S.RecLoopGainPercent = 100 : S.RecBgGainPercent = 100
        S.MuteMicDefault = False : S.MuteLoopDefault = False : S.MicInputMode = "Stereo"
        S.FadeInEnabled = False : S.FadeOutEnabled = False : S.FadeOutSoftStop = False
        S.Fx_Mic_Enable = False : S.Fx_Master_Limiter_Enable = True : S.Fx_Master_Limiter_ThresholdDb = -1
        S.BgFilePath = "" : S.BgLoop = False : S.BgOffsetMs = 0 : S.DuckingEnabled = False
        S.MultiMicEnabled = False : S.MultiMicConfig1 = ""
        S.FileNamingPattern = "" : S.FileNamingCustomValues = "" : S.LastFormat = "WAV"
        S.AutoRecMode = "Disabled" : S.UseSR = False : S.EnableSounds = False : S.SuspendDuringRec = False
        root = Path.Combine(Path.GetTempPath(), "rectest_" & Guid.NewGuid().ToString("N"))
        inDir = Directory.CreateDirectory(Path.Combine(root, "in")).FullName
        outDir = Directory.CreateDirectory(Path.Combine(root, "out")).FullName
        Environment.SetEnvironmentVariable("STANDIN_MIC1_WAV", If(mic1 > 0, Tone(mic1, 3, 48000, mic1Right), Nothing))
        Environment.SetEnvironmentVariable("STANDIN_LOOPBACK_WAV", If(loopHz > 0, Tone(loopHz, 3, 44100), Nothing))
        Environment.SetEnvironmentVariable("STANDIN_MIC2_WAV", If(mic2 > 0, Tone(mic2, 3, 48000), Nothing))
    End Sub

    ''' <summary>A 16-bit stereo sine at half scale (right channel at hzRight when given).</summary>
    Private Function Tone(hz As Integer, seconds As Double, rate As Integer, Optional hzRight As Integer = 0) As String
        Dim file = Path.Combine(inDir, $"tone_{hz}_{hzRight}_{rate}.wav")
        Using w As New WaveFileWriter(file, New WaveFormat(rate, 16, 2))
            For i = 0 To CInt(seconds * rate) - 1
                Dim l = CSng(0.5 * Math.Sin(2 * Math.PI * hz * i / rate))
                w.WriteSample(l)
                w.WriteSample(If(hzRight > 0, CSng(0.5 * Math.Sin(2 * Math.PI * hzRight * i / rate)), l))
            Next
        End Using
        Return file
    End Function

    ''' <summary>One second of a half-scale sine as 48 kHz stereo float, the capture file format.</summary>
    Private Function FloatTone(hz As Integer, name As String) As String
        Dim file = Path.Combine(inDir, name)
        Using w As New WaveFileWriter(file, WaveFormat.CreateIeeeFloatWaveFormat(48000, 2))
            For i = 0 To 47999
                Dim v = CSng(0.5 * Math.Sin(2 * Math.PI * hz * i / 48000))
                w.WriteSample(v) : w.WriteSample(v)
            Next
        End Using
        Return file
    End Function

    Private Shared Function Device(flow As DataFlow) As MMDevice
        Return Devices.EnumerateAudioEndPoints(flow, DeviceState.Active)(0)
    End Function

    Private Shared Function EnabledMultiMic() As MultiMicConfiguration
        S.MultiMicEnabled = True
        S.MultiMicConfig1 = Mic2Config
        Dim config As New MultiMicConfiguration()
        config.LoadFromSettings()
        Return config
    End Function

    ''' <summary>As BtnAvvia_Click: gains from the settings, then StartRecording.</summary>
    Private Sub Start(engine As AudioEngine, fmt As String, mode As SaveMode, Optional speak As Action(Of String) = Nothing, Optional multi As MultiMicConfiguration = Nothing)
        started.Add(engine)
        engine.SetRecordingGains(S.RecMicGainPercent, S.RecLoopGainPercent)
        engine.StartRecording(Device(DataFlow.Capture), Device(DataFlow.Render), outDir, fmt, mode, 0, Nothing, multi, speak, Nothing, Nothing)
    End Sub

    ''' <summary>As BtnStop_Click: StopRecording, waiting for its fully-stopped callback.</summary>
    Private Shared Sub StopAndWait(engine As AudioEngine)
        Dim done As New ManualResetEventSlim()
        engine.StopRecording(Nothing, Nothing, Sub() done.Set(), Nothing)
        Assert.True(done.Wait(20000), "export did not finish")
    End Sub

    Private Sub Record(engine As AudioEngine, fmt As String, mode As SaveMode, seconds As Double, Optional multi As MultiMicConfiguration = Nothing)
        Start(engine, fmt, mode, Nothing, multi)
        Thread.Sleep(CInt(seconds * 1000))
        StopAndWait(engine)
    End Sub

    ''' <summary>The main window without showing it (no startup checks), devices listed, handle made.</summary>
    Private Function NewMainWindow() As Form1
        Dim form As New Form1()
        Dim handle = form.Handle
        Run(form, "CaricaDispositivi")
        started.Add(Field(Of AudioEngine)(form, "engine"))
        Return form
    End Function

    Private Shared Function PumpUntil(condition As Func(Of Boolean), seconds As Double) As Boolean
        Dim clock = Diagnostics.Stopwatch.StartNew()
        While Not condition()
            If clock.Elapsed.TotalSeconds > seconds Then Return False
            Application.DoEvents()
            Thread.Sleep(5)
        End While
        Return True
    End Function

    ''' <summary>Runs act; any other window the program opens meanwhile (a modal message) is closed and its title returned.</summary>
    Private Shared Function CloseDialogsWhile(form As Form, act As Action) As List(Of String)
        Dim seen As New List(Of String)
        Using closer As New System.Windows.Forms.Timer With {.Interval = 200}
            AddHandler closer.Tick, Sub()
                                        For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x IsNot form).ToList()
                                            seen.Add(f.Text)
                                            f.Close()
                                        Next
                                    End Sub
            closer.Start()
            act()
            PumpUntil(Function() False, 0.3)
        End Using
        Return seen
    End Function

    Private Shared Sub NoDialogsWhile(form As Form, act As Action)
        Assert.Empty(CloseDialogsWhile(form, act))
    End Sub

    Private Shared Function Ffmpeg(args As String) As String
        Dim psi As New ProcessStartInfo(FFmpegManager.GetFFmpegPath(), args) With {.UseShellExecute = False, .RedirectStandardError = True}
        Using p = Process.Start(psi)
            Dim err = p.StandardError.ReadToEnd()
            p.WaitForExit()
            Return err
        End Using
    End Function

    Private Shared Function Samples(file As String, ByRef channels As Integer, ByRef rate As Integer) As Single()
        Using r As New WaveFileReader(file)
            Dim sp = r.ToSampleProvider()
            channels = sp.WaveFormat.Channels : rate = sp.WaveFormat.SampleRate
            Dim all As New List(Of Single)
            Dim buf(9599) As Single
            Dim n = sp.Read(buf, 0, buf.Length)
            While n > 0
                all.AddRange(buf.Take(n))
                n = sp.Read(buf, 0, buf.Length)
            End While
            Return all.ToArray()
        End Using
    End Function

    Private Shared Function Duration(file As String) As Double
        Using r As New WaveFileReader(file)
            Return r.TotalTime.TotalSeconds
        End Using
    End Function

    Private Shared Function Peak(file As String) As Double
        Return Samples(file, 0, 0).Max(Function(v) Math.Abs(v))
    End Function

    ''' <summary>Amplitude of the sine at hz in one channel (Goertzel), over lenSec from fromSec (0 = to the end).</summary>
    Private Shared Function Amp(file As String, hz As Double, Optional fromSec As Double = 0, Optional lenSec As Double = 0, Optional ch As Integer = 0) As Double
        Dim channels, rate As Integer
        Dim all = Samples(file, channels, rate)
        Dim first = CInt(fromSec * rate)
        Dim count = Math.Min(all.Length \ channels - first, If(lenSec > 0, CInt(lenSec * rate), Integer.MaxValue))
        Assert.True(count > 0, $"{file} is shorter than {fromSec} s")
        Dim c = 2 * Math.Cos(2 * Math.PI * hz / rate), s1 = 0.0, s2 = 0.0
        For i = first To first + count - 1
            Dim s0 = all(i * channels + ch) + c * s1 - s2
            s2 = s1 : s1 = s0
        Next
        Return 2 * Math.Sqrt(Math.Max(0, s1 * s1 + s2 * s2 - c * s1 * s2)) / count
    End Function

End Class
