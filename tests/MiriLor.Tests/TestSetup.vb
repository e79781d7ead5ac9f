Imports System.IO
Imports NAudio.Wave

' The program keeps shared state (My.Settings, the current language, the stand-in devices):
' tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Reflection on the program's private members, and the helpers the test classes share.</summary>
Friend Module Helpers

    Private Const Flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or
                                                     Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Static

    Function Field(Of T)(target As Object, name As String) As T
        Dim type = target.GetType()
        While type IsNot Nothing
            ' A WithEvents field is kept under its name with a leading underscore.
            Dim fi = If(type.GetField(name, Flags), type.GetField("_" & name, Flags))
            If fi IsNot Nothing Then Return DirectCast(fi.GetValue(target), T)
            type = type.BaseType
        End While
        Throw New MissingFieldException(target.GetType().Name, name)
    End Function

    Function Field(target As Object, name As String) As Object
        Return Field(Of Object)(target, name)
    End Function

    Sub SetField(target As Object, name As String, value As Object)
        target.GetType().GetField(name, Flags).SetValue(target, value)
    End Sub

    Function Run(target As Object, name As String, ParamArray args() As Object) As Object
        Return target.GetType().GetMethod(name, Flags).Invoke(target, args)
    End Function

    ''' <summary>Presses a key combination in the main window (its ProcessCmdKey); True when it was handled.</summary>
    Function Press(form As Form1, keyData As Keys) As Boolean
        Dim method = GetType(Form1).GetMethod("ProcessCmdKey", Flags, Nothing, {GetType(Message).MakeByRefType(), GetType(Keys)}, Nothing)
        Return CBool(method.Invoke(form, {Message.Create(form.Handle, &H100, IntPtr.Zero, IntPtr.Zero), keyData}))
    End Function

    ''' <summary>Pumps the UI thread's messages for ms, or until the condition holds; returns whether it holds.</summary>
    Function Pump(ms As Integer, Optional until As Func(Of Boolean) = Nothing) As Boolean
        Dim clock = Stopwatch.StartNew()
        Do
            Application.DoEvents()
            If until IsNot Nothing AndAlso until() Then Return True
            Threading.Thread.Sleep(10)
        Loop While clock.ElapsedMilliseconds < ms
        Return until Is Nothing OrElse until()
    End Function

    ''' <summary>
    ''' Runs action while a timer hands each modal window that opens (message box, dialog) once to
    ''' answer (default CloseIt), from inside its modal loop. Returns them in the order they opened.
    ''' </summary>
    Function Answering(action As Action, Optional answer As Action(Of Form) = Nothing) As List(Of Form)
        Dim seen As New List(Of Form)
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick, Sub()
                                       For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                                           If f.Modal AndAlso f.Visible AndAlso Not seen.Contains(f) Then
                                               seen.Add(f)
                                               If answer Is Nothing Then CloseIt(f) Else answer(f)
                                           End If
                                       Next
                                   End Sub
            timer.Start()
            action()
            Pump(200)
        End Using
        Return seen
    End Function

    ''' <summary>OK on a message box, Close on another window.</summary>
    Sub CloseIt(f As Form)
        If IsBox(f) Then f.DialogResult = DialogResult.OK Else f.Close()
    End Sub

    Function Reply(result As DialogResult) As Action(Of Form)
        Return Sub(f) f.DialogResult = result
    End Function

    ''' <summary>Types the text in the dialog's text box and presses its default button.</summary>
    Function Typing(text As String) As Action(Of Form)
        Return Sub(f)
                   f.Controls.OfType(Of TextBox)().First().Text = text
                   f.AcceptButton.PerformClick()
               End Sub
    End Function

    Function IsBox(f As Form) As Boolean
        Return f.GetType().Name = "MessageBoxForm"
    End Function

    ''' <summary>The text of a message box (Mono keeps it in msgbox_text), else the window's title.</summary>
    Function BoxText(f As Form) As String
        Dim fi = f.GetType().GetField("msgbox_text", Flags)
        Return If(fi Is Nothing, f.Text, CStr(fi.GetValue(f)))
    End Function

    ''' <summary>A 16-bit (or float) WAV with one sine per channel at amplitude amp, silent outside fromS..toS.</summary>
    Function WriteTone(file As String, seconds As Double, amp As Double, hz As Double(), Optional rate As Integer = 48000,
                       Optional fromS As Double = 0, Optional toS As Double = Double.MaxValue, Optional asFloat As Boolean = False) As String
        Using w As New WaveFileWriter(file, If(asFloat, WaveFormat.CreateIeeeFloatWaveFormat(rate, hz.Length), New WaveFormat(rate, 16, hz.Length)))
            For i = 0 To CInt(seconds * rate) - 1
                Dim t = i / rate
                For Each f In hz
                    w.WriteSample(If(t >= fromS AndAlso t < toS, CSng(amp * Math.Sin(2 * Math.PI * f * t)), 0F))
                Next
            Next
        End Using
        Return file
    End Function

    Function Samples(file As String, ByRef channels As Integer, ByRef rate As Integer) As Single()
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

    Function Duration(file As String) As Double
        Using r As New WaveFileReader(file)
            Return r.TotalTime.TotalSeconds
        End Using
    End Function

    ''' <summary>Largest sample of any channel between fromS and toS.</summary>
    Function Peak(file As String, Optional fromS As Double = 0, Optional toS As Double = 1000) As Double
        Dim ch, rate As Integer
        Dim all = Samples(file, ch, rate)
        Dim first = CInt(fromS * rate) * ch
        Return all.Skip(first).Take(CInt(Math.Min(all.Length, toS * rate * ch)) - first).DefaultIfEmpty().Max(Function(v) Math.Abs(v))
    End Function

    ''' <summary>
    ''' Amplitude of the sine at hz in one channel between fromS and toS (Goertzel): the largest over
    ''' its 50 ms blocks, so a dropout on a loaded machine does not hide a tone.
    ''' </summary>
    Function Level(file As String, hz As Double, Optional fromS As Double = 0, Optional toS As Double = 1000, Optional channel As Integer = 0) As Double
        Dim ch, rate As Integer
        Dim all = Samples(file, ch, rate)
        Dim block = rate \ 20, best = 0.0
        Dim first = CInt(fromS * rate), last = Math.Min(CInt(toS * rate), all.Length \ ch)
        Assert.True(last - first >= block, $"{file} holds no 50 ms from {fromS} s")
        Dim k = 2 * Math.Cos(2 * Math.PI * hz / rate)
        For start = first To last - block Step block
            Dim s1 = 0.0, s2 = 0.0
            For i = start To start + block - 1
                Dim s0 = all(i * ch + channel) + k * s1 - s2
                s2 = s1 : s1 = s0
            Next
            best = Math.Max(best, 2 * Math.Sqrt(Math.Max(0, s1 * s1 + s2 * s2 - k * s1 * s2)) / block)
        Next
        Return best
    End Function

    ''' <summary>The checkout's root (the folder holding src/MiriLor.vbproj).</summary>
    Function RepoRoot() As String
        Dim dir = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While dir IsNot Nothing AndAlso Not File.Exists(Path.Combine(dir.FullName, "src", "MiriLor.vbproj"))
            dir = dir.Parent
        End While
        Return dir.FullName
    End Function

End Module

''' <summary>
''' Base of the test classes. Each test starts from the same plain settings with a folder of its
''' own, where recordings go; afterwards the settings are put back as found, the stand-in devices
''' go back to silence, the main windows it opened are closed and the recording sessions it left in
''' the temp folder (the next main window would offer them for recovery) are removed. What the
''' speech stand-in says ("[speech] text" on standard output) is kept for SpokenLines.
''' </summary>
Public MustInherit Class ProgramTest
    Implements IDisposable

    Friend ReadOnly settings As MiriLor.My.MySettings = MiriLor.My.MySettings.Default
    Protected ReadOnly work As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "mirilor-test-" & Guid.NewGuid().ToString("N"))).FullName
    ''' <summary>The recording folder (LastFolder) the main window starts with.</summary>
    Protected ReadOnly outDir As String = Directory.CreateDirectory(Path.Combine(work, "out")).FullName
    ''' <summary>MultiMicConfig1 with the stand-in's second microphone enabled, at gain 50.</summary>
    Protected Const SecondMic As String = "{0.0.1.00000000}.{standin-mic-2}|Microphone 2 (stand-in)|50|False|0|True"
    Private ReadOnly saved As New Dictionary(Of String, Object)
    Private ReadOnly sessionsBefore As HashSet(Of String) = Sessions()
    Private ReadOnly consoleBefore As TextWriter = Console.Out
    Private ReadOnly said As New StringWriter()
    Private ReadOnly saidSync As TextWriter = TextWriter.Synchronized(said)
    Private ReadOnly windows As New List(Of Form1)

    Protected Sub New()
        For Each p As Configuration.SettingsProperty In settings.Properties
            saved(p.Name) = settings(p.Name)
        Next
        settings.LastFolder = outDir : settings.LastFormat = "WAV" : settings.LastMode = "Merged" : settings.LastMicId = ""
        settings.UseSR = False : settings.EnableSounds = False : settings.SuspendDuringRec = False : settings.Verbosity = "Essenziale"
        settings.RecMicGainPercent = 100 : settings.RecLoopGainPercent = 100 : settings.RecBgGainPercent = 100
        settings.MuteMicDefault = False : settings.MuteLoopDefault = False : settings.MuteBgDefault = False
        settings.MicInputMode = "Stereo" : settings.MultiMicEnabled = False : settings.MultiMicConfig1 = ""
        settings.Fx_Mic_Enable = False : settings.Fx_Master_Limiter_Enable = True : settings.Fx_Master_Limiter_ThresholdDb = -1
        settings.FadeInEnabled = False : settings.FadeOutEnabled = False : settings.FadeOutSoftStop = False
        settings.BgFilePath = "" : settings.BgLoop = False : settings.BgOffsetMs = 0 : settings.DuckingEnabled = False
        settings.AutoMuteMicWithBackground = False : settings.EnableLoopbackInMonitor = False
        settings.PreviewLatencyMs = 50 : settings.MonitorOutputDeviceId = ""
        settings.FileNamingPattern = "" : settings.FileNamingCustomValues = ""
        settings.AutoRecMode = "Disabled" : settings.AutoRecStartBehavior = "Manual"
        For i = 1 To 10
            settings($"Schedule{i}") = ""
        Next
        settings.SkippedSchedules = ""
        settings.MinimizeToTrayOnClose = False : settings.StartInTrayOnManualStartup = False
        settings.StartInTrayOnWindowsStartup = False : settings.AutoStartWithWindows = False
        settings.CustomKeyboardShortcuts = "" : settings.EnableGlobalShortcuts = True
        settings.Save()
        KeyboardShortcutManager.Instance.ResetAllShortcuts()
        Console.SetOut(saidSync)
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        For Each w In windows
            Finish(w)
        Next
        Console.SetOut(consoleBefore)
        KeyboardShortcutManager.Instance.ResetAllShortcuts()
        For Each kv In saved
            settings(kv.Key) = kv.Value
        Next
        settings.Save()
        For Each v In {"STANDIN_MIC1_WAV", "STANDIN_MIC2_WAV", "STANDIN_LOOPBACK_WAV", "STANDIN_SPEAKERS_WAV"}
            Environment.SetEnvironmentVariable(v, Nothing)
        Next
        For Each leftover In Sessions().Except(sessionsBefore).Concat({work})
            Try : Directory.Delete(leftover, True) : Catch : End Try
        Next
    End Sub

    ''' <summary>Recording session folders of this process (the engine names them after its id).</summary>
    Private Shared Function Sessions() As HashSet(Of String)
        Return New HashSet(Of String)(Directory.GetDirectories(Path.GetTempPath(), "MiriLor_*_" & Process.GetCurrentProcess().Id))
    End Function

    ''' <summary>
    ''' The main window shown (its Load run). Windows its start opens are handed to answer; with
    ''' none given, none may open.
    ''' </summary>
    Protected Function NewForm(Optional answer As Action(Of Form) = Nothing) As Form1
        Dim form As New Form1()
        windows.Add(form)
        Dim opened = Answering(AddressOf form.Show, answer)
        If answer Is Nothing Then Assert.Empty(opened.Select(AddressOf BoxText))
        Pump(300)
        Return form
    End Function

    ''' <summary>Closes the window for good, whatever MinimizeToTrayOnClose says; a recording in it is dropped.</summary>
    Protected Shared Sub Finish(form As Form1)
        If Not form.IsDisposed Then
            Field(Of Timer)(form, "scheduleTimer")?.Stop()
            Dim engine = Field(Of AudioEngine)(form, "engine")
            If engine.IsRecording Then engine.ForceStop()
            Pump(20000, Function() Not Field(Of Boolean)(engine, "stopping"))
            SetField(form, "isExitingFromTray", True)
            form.Close()
            form.Dispose()
        End If
        Pump(100)
    End Sub

    ''' <summary>
    ''' Presses Start, runs each step after a pause of seconds, presses Stop after one more pause and
    ''' waits until Start comes back (the export written); returns the files it made in outDir. No
    ''' message box may open meanwhile.
    ''' </summary>
    Protected Function Record(form As Form1, seconds As Double, ParamArray steps() As Action) As String()
        Dim before = Directory.GetFiles(outDir)
        Dim start = Field(Of Button)(form, "btnAvvia")
        Dim opened = Answering(Sub()
                                   start.PerformClick()
                                   For Each [step] In steps
                                       Pump(CInt(seconds * 1000))
                                       [step]?.Invoke()
                                   Next
                                   Pump(CInt(seconds * 1000))
                                   Field(Of Button)(form, "btnStop").PerformClick()
                                   Pump(30000, Function() start.Enabled)
                               End Sub)
        Assert.Empty(opened.Select(AddressOf BoxText))
        Assert.True(start.Enabled, "the export did not finish")
        Return Directory.GetFiles(outDir).Except(before).ToArray()
    End Function

    Protected Sub ClearSpeech()
        SyncLock saidSync
            said.GetStringBuilder().Clear()
        End SyncLock
    End Sub

    Protected Function SpokenLines() As List(Of String)
        Dim text As String
        SyncLock saidSync
            text = said.ToString()
        End SyncLock
        Return text.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).
            Select(Function(l) l.TrimEnd(vbCr(0))).
            Where(Function(l) l.StartsWith("[speech] ")).
            Select(Function(l) l.Substring(9)).ToList()
    End Function

    Protected Function SpokenCount(key As String) As Integer
        Dim text = Localization.T(key)
        Return SpokenLines().Where(Function(l) l = text).Count()
    End Function

End Class
