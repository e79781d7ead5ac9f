Imports System.IO
Imports Newtonsoft.Json

''' <summary>
''' Record, pause, stop and export through the main window's buttons and shortcuts, on the stand-in
''' devices. Tones: main mic 440 Hz, loopback 880 Hz, second mic 1320 Hz, background 220 Hz.
''' </summary>
Public Class RecordingTests
    Inherits ProgramTest

    ' ---------- jobs ----------

    <Fact>
    Public Sub MergedExportHoldsMicAndLoopAtRecGainsNamedByPatternWithClashSuffix()
        Sources(mic1:=440, loopHz:=880)
        ' Sources writes half-scale tones, so at 50 % the 440 Hz mic should come out near 0.5 ×
        ' 0.5 = 0.25 and at 120 % the 880 Hz loopback near 0.5 × 1.2 = 0.6; the ranges below allow
        ' about ±10 % around those.
        settings.RecMicGainPercent = 50
        settings.RecLoopGainPercent = 120
        settings.FileNamingPattern = "custom_name"
        settings.FileNamingCustomValues = "custom_name:Take"
        ' An empty Take.wav already in the output folder forces the name clash, so the export has
        ' to pick "Take (2).wav" and leave this file at length 0 rather than overwrite it.
        File.WriteAllText(Path.Combine(outDir, "Take.wav"), "")

        Dim outFile = Assert.Single(Record(NewForm(), 1.2))

        Assert.Equal("Take (2).wav", Path.GetFileName(outFile))
        Assert.Equal(0, New FileInfo(Path.Combine(outDir, "Take.wav")).Length)
        Assert.InRange(Level(outFile, 440), 0.22, 0.28)
        Assert.InRange(Level(outFile, 880), 0.54, 0.66)
    End Sub

    <Fact>
    Public Sub SeparateExportWritesMicMic2LoopAndBgFiles()
        ' Expected levels come from the half-scale sources: mic untouched at 0.5, loopback 0.5 ×
        ' 50 % = 0.25, background 0.5 × 80 % = 0.4, and the second mic at 0.25.
        Sources(mic1:=440, loopHz:=880, mic2:=1320)
        settings.LastMode = "Separate"
        settings.MultiMicEnabled = True
        settings.MultiMicConfig1 = SecondMic
        settings.RecLoopGainPercent = 50
        settings.RecBgGainPercent = 80
        settings.FileNamingPattern = "custom_name"
        settings.FileNamingCustomValues = "custom_name:Sep"
        Dim form = NewForm()
        settings.BgFilePath = WriteTone(Path.Combine(work, "bg.wav"), 3, 0.5, {220, 220}, 44100)

        Dim files = Record(form, 1.2)

        ' Once the separate export is written, no file in a MiriLor_ session folder may still be
        ' held open by this process.
        Assert.Empty(OpenSessionFiles())
        Dim expected = {("Sep_MIC.wav", 440, 0.5), ("Sep_MIC2.wav", 1320, 0.25), ("Sep_LOOP.wav", 880, 0.25), ("Sep_BG.wav", 220, 0.4)}
        Assert.Equal(expected.Select(Function(x) x.Item1).OrderBy(Function(x) x), files.Select(AddressOf Path.GetFileName).OrderBy(Function(x) x))
        For Each e In expected
            Dim f = Path.Combine(outDir, e.Item1)
            ' Each track's own tone must sit within ±15 % of its expected level, e.g. 0.25 gives
            ' 0.2125 to 0.2875.
            Assert.InRange(Level(f, e.Item2), e.Item3 * 0.85, e.Item3 * 1.15)
            ' Each separate file must hold only its own source: every other test tone has to stay
            ' below 0.01 in it.
            For Each other In {220, 440, 880, 1320}.Where(Function(hz) hz <> e.Item2)
                Assert.True(Level(f, other) < 0.01, $"{e.Item1} holds {other} Hz")
            Next
        Next
    End Sub

    ''' <summary>
    ''' Each format and bitrate chosen in the main window. Start comes back only once the export is
    ''' written: a Start during it would have its temp folder deleted by the old export's cleanup.
    ''' </summary>
    <Fact>
    Public Sub EveryCompressedFormatIsEncodedByFfmpegAtTheChosenBitrate()
        Sources(mic1:=440, loopHz:=880)
        Dim form = NewForm()
        Dim formats = Field(Of ComboBox)(form, "cboFormato"), bitrates = Field(Of ComboBox)(form, "cboBitrate")
        ' Fields are format name, bitrate to pick, expected extension, codec line ffmpeg should
        ' report, and bitrate text to find, left empty where the probe output is not checked for
        ' one.
        For Each f In {("MP3", "128", ".mp3", "Audio: mp3", "128 kb/s"), ("AAC", "160", ".m4a", "Audio: aac", ""), ("WMA", "64", ".wma", "Audio: wmav2", "64 kb/s"),
                       ("OPUS", "96", ".opus", "Audio: opus", ""), ("AC3", "96", ".ac3", "Audio: ac3", "96 kb/s"), ("FLAC", "", ".flac", "Audio: flac", "")}
            ' Selects the first combo entry whose text starts with the format name, so the entry
            ' may carry extra text after it.
            formats.SelectedIndex = formats.Items.Cast(Of String)().ToList().FindIndex(Function(x) x.StartsWith(f.Item1))
            ' FLAC has no bitrate in the table, so the bitrate combo is left as it was.
            If f.Item2 <> "" Then bitrates.SelectedItem = f.Item2
            Dim outFile = Assert.Single(Record(form, 1))

            Assert.Equal(f.Item3, Path.GetExtension(outFile))
            ' With an input and no output, ffmpeg only prints the stream description to stderr
            ' (and exits with an error), which Ffmpeg returns for the Contains checks.
            Dim probe = Ffmpeg($"-hide_banner -i ""{outFile}""")
            Assert.Contains(f.Item4, probe)
            Assert.Contains("48000 Hz, stereo", probe)
            If f.Item5 <> "" Then Assert.Contains(f.Item5, probe)
            Dim decoded = Path.Combine(work, "decoded.wav")
            ' Decodes to 48 kHz stereo 16-bit PCM so Duration and Level can read every format the
            ' same way.
            Ffmpeg($"-y -loglevel error -i ""{outFile}"" -ar 48000 -ac 2 -c:a pcm_s16le ""{decoded}""")
            Assert.InRange(Duration(decoded), 0.9, 1.5)
            Assert.InRange(Level(decoded, 440), 0.4, 0.6)
            Assert.InRange(Level(decoded, 880), 0.4, 0.6)
        Next
    End Sub

    ''' <summary>Ctrl+R, Ctrl+P twice, Ctrl+S: the paused time is left out, and each step is said once.</summary>
    <Fact>
    Public Sub PausedTimeIsLeftOutOfTheFileAndEachStepIsSpokenOnce()
        Sources(mic1:=440, loopHz:=880)
        settings.UseSR = True
        Dim form = NewForm()
        ' Localization keys of the announcements expected, one for each step from start to export.
        Dim steps = {"Say_RecStarted", "Say_Pause", "Say_Resume", "Say_RecStoppedProcessing", "Say_ExportDone"}
        Assert.Empty(Answering(Sub()
                                   Assert.True(Press(form, Keys.Control Or Keys.R))
                                   Pump(600)
                                   Assert.True(Press(form, Keys.Control Or Keys.P))
                                   Assert.True(Field(Of AudioEngine)(form, "engine").IsPaused)
                                   ' 600 ms recorded, then 1200 ms paused and another 600 ms
                                   ' recorded, so a file near 1.2 s shows the pause was left out;
                                   ' 2.4 s would mean it was kept.
                                   Pump(1200)
                                   ' The second Ctrl+P resumes; its return value is not asserted.
                                   Press(form, Keys.Control Or Keys.P)
                                   Pump(600)
                                   Assert.True(Press(form, Keys.Control Or Keys.S))
                                   ' Waits up to 20000 on the condition that every step has been
                                   ' spoken at least once; the extra 300 that follows gives a
                                   ' repeated announcement time to appear before the count of
                                   ' exactly one is checked.
                                   Pump(20000, Function() steps.All(Function(k) SpokenCount(k) > 0))
                                   Pump(300)
                               End Sub).Select(AddressOf BoxText))

        Dim outFile = Assert.Single(Directory.GetFiles(outDir))
        Assert.InRange(Duration(outFile), 1.0, 1.6)
        Assert.InRange(Level(outFile, 440, 0.1, 0.5), 0.4, 0.6)
        Assert.All(steps, Sub(k) Assert.Equal(1, SpokenCount(k)))
    End Sub

    <Fact>
    Public Sub MuteAndGainChangesDuringRecordingReachTheFile()
        Sources(mic1:=440, loopHz:=880)
        Dim form = NewForm()
        ' The two actions are expected to take effect near 0.5 s and 1.0 s, which is why the level
        ' windows below fall between and after those points.
        Dim outFile = Assert.Single(Record(form, 0.5,
                                           Sub() Field(Of CheckBox)(form, "chkMuteMic").Checked = True,
                                           Sub()
                                               ' Ctrl+1 brings the mic back, so 440 Hz returns to
                                               ' half scale in the last window.
                                               Press(form, Keys.Control Or Keys.D1)
                                               Field(Of NumericUpDown)(form, "numRecLoopGain").Value = 50
                                           End Sub))

        Assert.InRange(Level(outFile, 440, 0.1, 0.4), 0.4, 0.6)
        Assert.InRange(Level(outFile, 880, 0.1, 0.4), 0.4, 0.6)
        Assert.True(Level(outFile, 440, 0.65, 0.85) < 0.02, "mic muted by the check box")
        Assert.InRange(Level(outFile, 880, 0.65, 0.85), 0.4, 0.6)
        Assert.InRange(Level(outFile, 440, 1.15, 1.35), 0.4, 0.6)
        ' The loopback gain set to 50 halves the 0.5 tone to about 0.25.
        Assert.InRange(Level(outFile, 880, 1.15, 1.35), 0.2, 0.3)
        ' Muting through the check box during a take must not touch the saved default, while the
        ' gain change is written to settings.
        Assert.False(settings.MuteMicDefault)
        Assert.Equal(50, settings.RecLoopGainPercent)
    End Sub

    <Fact>
    Public Sub BackgroundMp3IsMixedLoopedAfterItsOffsetAndDuckedUnderTheVoice()
        Sources(mic1:=440)
        Dim form = NewForm()
        ' A 1 s background tone at 220 Hz, half scale; converted to MP3 below so the background
        ' path has to decode MP3.
        Dim bgWav = WriteTone(Path.Combine(work, "bg.wav"), 1, 0.5, {220, 220}, 44100)
        settings.BgFilePath = Path.ChangeExtension(bgWav, ".mp3")
        Ffmpeg($"-y -loglevel error -i ""{bgWav}"" -c:a libmp3lame -b:a 192k ""{settings.BgFilePath}""")
        settings.BgLoop = True
        settings.BgOffsetMs = 300
        settings.RecBgGainPercent = 60
        settings.DuckingEnabled = True
        ' The half-scale mic tone sits near −6 dBFS, well above −30 dB, so ducking engages while
        ' the voice is present.
        settings.DuckingThresholdDb = -30
        settings.DuckingAttenuationDb = -12

        Dim outFile = Assert.Single(Record(form, 1.1, Sub() Field(Of CheckBox)(form, "chkMuteMic").Checked = True))

        ' 0-0.3 s offset, 0.3-1.3 s first pass under the voice, 1.3-1.6 s offset again, then the
        ' second pass with the mic muted.
        Assert.True(Level(outFile, 220, 0.02, 0.24) < 0.02, "offset")
        ' Background gain 60 % gives 0.5 × 0.6 = 0.3; ducked by −12 dB (×0.251) that is about
        ' 0.075, hence 0.05 to 0.1.
        Assert.InRange(Level(outFile, 220, 0.5, 0.9), 0.05, 0.1)
        ' With the mic muted for the second pass there is no ducking, so the background returns to
        ' about 0.3.
        Assert.InRange(Level(outFile, 220, 1.7, 2.0), 0.25, 0.32)
    End Sub

    <Fact>
    Public Sub FadesSoftStopAndChannelStripShapeTheExport()
        Sources(mic1:=440, loopHz:=880)
        settings.FadeInEnabled = True
        settings.FadeInMs = 400
        settings.FadeOutEnabled = True
        settings.FadeOutMs = 400
        settings.FadeOutSoftStop = True
        settings.Fx_Mic_Enable = True
        settings.Fx_Mic_Comp_Enable = True
        settings.Fx_Mic_Comp_ThresholdDb = -24
        settings.Fx_Mic_Comp_Ratio = 4D
        settings.Fx_Master_Limiter_ThresholdDb = -12

        Dim outFile = Assert.Single(Record(NewForm(), 1.2))

        Dim len = Duration(outFile)
        ' The take lasts 1.2 s; 1.5 to 1.9 s is consistent with the soft stop adding the 400 ms
        ' fade-out after stop (1.2 + 0.4 = 1.6).
        Assert.InRange(len, 1.5, 1.9)
        Dim mid880 = Level(outFile, 880, 0.6, 0.9)
        Assert.True(Level(outFile, 880, 0, 0.05) < mid880 * 0.3, "fade-in")
        Assert.True(Level(outFile, 880, len - 0.07, len - 0.01) < mid880 * 0.3, "fade-out")
        ' The mic at −6 dBFS is 18 dB over the −24 dB threshold; at 4:1 only 4.5 dB of that is
        ' kept, so it should land well under half the loopback level.
        Assert.True(Level(outFile, 440, 0.6, 0.9) < mid880 * 0.5, "mic compressor")
        ' −12 dB is about 0.251 of full scale, so the peak must stay below 0.27.
        Assert.True(Peak(outFile) < 0.27, "master limiter")
    End Sub

    ''' <summary>A 20 ms full-scale burst on a half-scale level: the limiter's 3 ms lookahead lowers the gain before it arrives.</summary>
    <Fact>
    Public Sub LimiterLookaheadLowersTheGainAheadOfATransient()
        Dim mic = Path.Combine(work, "burst.wav")
        Using w As New NAudio.Wave.WaveFileWriter(mic, NAudio.Wave.WaveFormat.CreateIeeeFloatWaveFormat(48000, 2))
            For i = 0 To 47999
                ' At 48 kHz, frames 24000 to 24959 are 960 frames, a 20 ms full-scale burst in the
                ' middle of one second at 0.5.
                Dim v = If(i >= 24000 AndAlso i < 24960, 1.0F, 0.5F)
                w.WriteSample(v) : w.WriteSample(v)
            Next
        End Using
        Environment.SetEnvironmentVariable("STANDIN_MIC1_WAV", mic)

        Dim ch, rate As Integer
        Dim x = Samples(Assert.Single(Record(NewForm(), 1.2)), ch, rate)

        ' First frame whose left sample passes 0.7, i.e. where the burst shows in the output
        ' despite the limiter.
        Dim burst = Enumerable.Range(0, x.Length \ ch).First(Function(i) x(i * ch) > 0.7F)
        ' At 48 kHz, 200 frames is about 4.2 ms before the burst, earlier than a 3 ms (144-frame)
        ' lookahead reaches, so the level is still the untouched 0.5.
        Assert.InRange(x((burst - 200) * ch), 0.49F, 0.51F)
        ' 100 frames (about 2.1 ms) before the burst lies inside the lookahead, so the gain has
        ' already come down to 0.43 to 0.46.
        Assert.InRange(x((burst - 100) * ch), 0.43F, 0.46F)
        ' Take counts interleaved samples, so 1000 samples cover 500 stereo frames of the burst;
        ' none may reach 0.9.
        Assert.True(x.Skip(burst * ch).Take(1000).Max() < 0.9F, "limiter")
    End Sub

    ''' <summary>The "+" beside the microphone: the second one checked at gain 50, OK; the next recording holds it.</summary>
    <Fact>
    Public Sub MicrophoneCheckedInMultiMicWindowIsSavedAndMixedIntoTheNextRecording()
        Sources(mic1:=440, mic2:=1320)
        Dim form = NewForm()
        Answering(Sub() Field(Of Button)(form, "btnConfigMultiMic").PerformClick(),
                  Sub(f) f.BeginInvoke(Sub()
                                           Field(Of CheckedListBox)(f, "lstMicrophones").SetItemChecked(0, True)
                                           Field(Of CheckedListBox)(f, "lstMicrophones").SelectedIndex = 0
                                           Field(Of TrackBar)(f, "trkVolume").Value = 50
                                           Field(Of Button)(f, "btnOK").PerformClick()
                                       End Sub))
        ' A fresh settings object reads what was persisted, so these checks prove OK saved the
        ' choice and not just the form's in-memory state.
        Dim saved As New MiriLor.My.MySettings()
        Assert.True(saved.MultiMicEnabled)
        Assert.Equal(SecondMic, saved.MultiMicConfig1)

        Dim outFile = Assert.Single(Record(form, 1.2))
        Assert.Empty(OpenSessionFiles())
        Assert.InRange(Level(outFile, 440), 0.4, 0.6)
        ' The second mic was set to volume 50, so its half-scale 1320 Hz tone comes out near 0.25.
        Assert.InRange(Level(outFile, 1320), 0.2, 0.3)
    End Sub

    ''' <summary>
    ''' A loopback that cannot start (its file missing) fails Start and the test with its own
    ''' error; once it is back, the test and a recording both run.
    ''' </summary>
    <Fact>
    Public Sub CaptureThatFailsToStartLeavesRecordingAndTestFreeToStartAgain()
        Sources(mic1:=440, loopHz:=880)
        Dim goodLoop = Environment.GetEnvironmentVariable("STANDIN_LOOPBACK_WAV")
        ' Points the loopback at a file that does not exist, so its capture cannot start.
        Environment.SetEnvironmentVariable("STANDIN_LOOPBACK_WAV", Path.Combine(work, "missing.wav"))
        Dim form = NewForm()
        Dim boxes = Answering(Sub()
                                  Field(Of Button)(form, "btnAvvia").PerformClick()
                                  Press(form, Keys.Control Or Keys.T)
                              End Sub).Select(AddressOf BoxText).ToList()
        Assert.Equal(2, boxes.Count)
        ' Both the Start button and Ctrl+T must each report the failure in a message box that
        ' names the missing file.
        Assert.All(boxes, Sub(t) Assert.Contains("missing.wav", t))

        Environment.SetEnvironmentVariable("STANDIN_LOOPBACK_WAV", goodLoop)
        Assert.Empty(Answering(Sub()
                                   Assert.True(Press(form, Keys.Control Or Keys.T))
                                   Pump(500)
                                   Press(form, Keys.Control Or Keys.T)
                                   ' The test is stopped by the second Ctrl+T; isTestUI going back
                                   ' to False within 15000 marks that the test mode has finished.
                                   Assert.True(Pump(15000, Function() Not Field(Of Boolean)(form, "isTestUI")))
                               End Sub).Select(AddressOf BoxText))
        Assert.InRange(Level(Assert.Single(Record(form, 1)), 880), 0.4, 0.6)
    End Sub

    ''' <summary>Ctrl+T starts the test; pressed again after a second it stops it and plays back what it took.</summary>
    <Fact>
    Public Sub TestRecordingIsPlayedBackOnTheSelectedOutput()
        Sources(mic1:=440, loopHz:=880)
        Dim speakers = Path.Combine(work, "speakers.wav")
        ' The playback is written to this file, which is then measured like a recording.
        Environment.SetEnvironmentVariable("STANDIN_SPEAKERS_WAV", speakers)
        Dim form = NewForm()
        Dim testDir As String = Nothing
        Assert.Empty(Answering(Sub()
                                   Assert.True(Press(form, Keys.Control Or Keys.T))
                                   ' The test file's folder is captured while the test runs, so it
                                   ' can be checked for removal after playback.
                                   testDir = Path.GetDirectoryName(Field(Of AudioEngine)(form, "engine").LastTestFilePath)
                                   Pump(1000)
                                   Assert.True(Press(form, Keys.Control Or Keys.T))
                                   Assert.True(Pump(15000, Function() Not Field(Of Boolean)(form, "isTestUI")))
                               End Sub).Select(AddressOf BoxText))

        Assert.False(Directory.Exists(testDir))
        Assert.InRange(Duration(speakers), 0.9, 1.5)
        Assert.InRange(Level(speakers, 440), 0.4, 0.6)
        Assert.InRange(Level(speakers, 880), 0.4, 0.6)
    End Sub

    <Fact>
    Public Sub LevelLabelsShowTheLiveInputLevelsWhileRecording()
        Sources(mic1:=440)
        Dim form = NewForm()
        Dim mic = "", loopback = ""
        Record(form, 1, Sub()
                            mic = Field(Of Label)(form, "lblMicLevel").Text
                            loopback = Field(Of Label)(form, "lblLoopLevel").Text
                        End Sub)
        Dim fmt = Localization.T("Lbl_LevelFmt")
        ' The mic at half scale is 20·log10(0.5) ≈ −6 dB; the silent loopback shows the −90 dB
        ' floor.
        Assert.Equal(String.Format(fmt, Localization.T("Lbl_MicLevel"), -6.0F), mic)
        Assert.Equal(String.Format(fmt, Localization.T("Lbl_LoopLevel"), -90.0F), loopback)
    End Sub

    ''' <summary>
    ''' Two sessions left as kill -9 leaves them: the next start offers each; Recover exports one,
    ''' Delete removes the other.
    ''' </summary>
    <Fact>
    Public Sub KilledRecordingIsOfferedAtStartThenRecoveredOrDeleted()
        Sources(mic1:=440, loopHz:=880, mic1Right:=1320)
        settings.MicInputMode = "Mono"
        Dim first = NewForm()
        Field(Of Button)(first, "btnAvvia").PerformClick()
        ' Lets the first form record for 1200 so the temp WAV files hold about a second of audio.
        Pump(1200)
        ' The session folder as it is mid-recording, WAV headers unwritten.
        Dim live = Field(Of String)(Field(Of AudioEngine)(first, "engine"), "tempDir")
        Dim crashed As New List(Of RecoveryManager.SessionManifest)
        For i = 1 To 2
            ' Each pass copies the live manifest, then gives it a new session id and its own temp
            ' folder, making two separate crashed sessions.
            Dim m = JsonConvert.DeserializeObject(Of RecoveryManager.SessionManifest)(File.ReadAllText(Path.Combine(live, ".recovery.json")))
            m.SessionId = Guid.NewGuid().ToString()
            m.TempDirectory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), $"MiriLor_test{i}_{Process.GetCurrentProcess().Id}")).FullName
            For Each f In Directory.GetFiles(live, "*.wav")
                File.Copy(f, Path.Combine(m.TempDirectory, Path.GetFileName(f)))
            Next
            ' The manifest's mic and loop paths must point at the copies, not at the live folder
            ' that Finish cleans up.
            m.TempMicPath = Path.Combine(m.TempDirectory, "mic.wav")
            m.TempLoopPath = Path.Combine(m.TempDirectory, "loop.wav")
            RecoveryManager.SaveManifest(m)
            crashed.Add(m)
        Next
        Finish(first)
        ' Switching back to Stereo shows that recovery follows the manifest's Mono setting and not
        ' the current one.
        settings.MicInputMode = "Stereo"

        Dim opened = New List(Of Form)
        NewForm(Sub(f)
                    opened.Add(f)
                    ' Any window other than a recovery dialog is closed; the first crashed session
                    ' is recovered and the other deleted, matched by session id.
                    If TypeOf f IsNot FormRecovery Then CloseIt(f) : Return
                    Dim recover = Field(Of RecoveryManager.SessionManifest)(f, "manifest").SessionId = crashed(0).SessionId
                    Dim text = Localization.T(If(recover, "Recovery_Dialog_Recover", "Recovery_Dialog_Delete"))
                    f.Controls.OfType(Of Button)().First(Function(b) b.Text = text).PerformClick()
                End Sub)

        Assert.Equal(2, opened.OfType(Of FormRecovery)().Count())
        ' The length is estimated from the temp mic file, in the capture format (48 kHz stereo float).
        Assert.All(opened.OfType(Of FormRecovery)(), Sub(r) Assert.Contains(" 1 secondi", Field(Of Label)(r, "lblMessage").Text))
        Assert.Single(opened.Where(AddressOf IsBox))   ' the success message
        ' Named by the default pattern from the session's start time; Mono input mode kept.
        Dim outFile = Assert.Single(Directory.GetFiles(outDir))
        Assert.Equal($"MyRecording_{crashed(0).StartTime:yyyyMMdd_HHmmss}.wav", Path.GetFileName(outFile))
        Assert.InRange(Duration(outFile), 1.0, 1.4)
        Assert.InRange(Level(outFile, 880), 0.35, 0.55)
        ' The right-channel 1320 Hz tone is expected near half its 0.5 source level under the Mono
        ' mode.
        Assert.InRange(Level(outFile, 1320), 0.18, 0.3)
        Assert.All(crashed, Sub(c) Assert.False(Directory.Exists(c.TempDirectory)))
        ' Neither session may still be reported as orphaned, so neither would be offered again on
        ' the next start.
        Assert.DoesNotContain(RecoveryManager.FindOrphanedSessions(), Function(o) crashed.Any(Function(c) c.SessionId = o.SessionId))
    End Sub

    ' ---------- helpers ----------

    ''' <summary>Half-scale stereo tones for the stand-in sources (0 = silence; the right channel at mic1Right when given).</summary>
    Private Sub Sources(Optional mic1 As Double = 0, Optional loopHz As Double = 0, Optional mic2 As Double = 0, Optional mic1Right As Double = 0)
        ' A zero frequency sets the variable to Nothing, so that source has no file; the loopback
        ' is written at 44100 Hz, unlike the two mics, which take WriteTone's default rate.
        Environment.SetEnvironmentVariable("STANDIN_MIC1_WAV", If(mic1 > 0, WriteTone(Path.Combine(work, "mic1.wav"), 3, 0.5, {mic1, If(mic1Right > 0, mic1Right, mic1)}), Nothing))
        Environment.SetEnvironmentVariable("STANDIN_LOOPBACK_WAV", If(loopHz > 0, WriteTone(Path.Combine(work, "loop.wav"), 3, 0.5, {loopHz, loopHz}, 44100), Nothing))
        Environment.SetEnvironmentVariable("STANDIN_MIC2_WAV", If(mic2 > 0, WriteTone(Path.Combine(work, "mic2.wav"), 3, 0.5, {mic2, mic2}), Nothing))
    End Sub

    ''' <summary>Files in recording session folders that this process still holds open (Linux /proc).</summary>
    Private Shared Function OpenSessionFiles() As String()
        ' Each entry under /proc/<pid>/fd links to an open file, so lines holding "/MiriLor_" are
        ' session files still open; this works only where /proc exists.
        Dim psi As New ProcessStartInfo("ls", $"-l /proc/{Process.GetCurrentProcess().Id}/fd") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using p = Process.Start(psi)
            Return p.StandardOutput.ReadToEnd().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) l.Contains("/MiriLor_")).ToArray()
        End Using
    End Function

    Private Shared Function Ffmpeg(args As String) As String
        Dim psi As New ProcessStartInfo(FFmpegManager.GetFFmpegPath(), args) With {.UseShellExecute = False, .RedirectStandardError = True}
        Using p = Process.Start(psi)
            ' ffmpeg writes its diagnostics to stderr; reading it to the end before WaitForExit
            ' keeps a full pipe from blocking both processes, and the text is returned whatever
            ' the exit code.
            Dim err = p.StandardError.ReadToEnd()
            p.WaitForExit()
            Return err
        End Using
    End Function

End Class
