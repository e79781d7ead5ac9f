Imports System.IO
Imports System.Reflection
Imports NAudio.Wave

''' <summary>
''' Scheduler window, scheduled recording, auto-recording window and the voice-triggered modes,
''' driven through Form1, FormScheduler and FormAutoRecording as a user drives them.
''' </summary>
Public Class SchedulerAndAutoRecTests

    Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance

    ''' <summary>The program's My.Settings.</summary>
    Private Shared ReadOnly Property Settings As MiriLor.My.MySettings
        Get
            Return MiriLor.My.MySettings.Default
        End Get
    End Property

    ' ===== Helpers =====

    Private Shared Sub Click(target As Object, handler As String)
        Run(target, handler, Nothing, EventArgs.Empty)
    End Sub

    Private Shared Function Pump(condition As Func(Of Boolean), timeoutMs As Integer) As Boolean
        Dim sw = Stopwatch.StartNew()
        While sw.ElapsedMilliseconds < timeoutMs
            Application.DoEvents()
            If condition() Then Return True
            Threading.Thread.Sleep(20)
        End While
        Return condition()
    End Function

    ''' <summary>Runs the action while every modal window that opens (message boxes) is answered.</summary>
    Private Shared Sub Answering(answer As DialogResult, action As Action)
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                   If f.Modal Then f.DialogResult = answer
                               Next
                           End Sub
        t.Start()
        Try
            action()
        Finally
            t.Stop()
            t.Dispose()
        End Try
    End Sub

    ''' <summary>16-bit mono 48 kHz: silence, tone at half scale, silence (seconds).</summary>
    Private Shared Function MakeBurstWav(folder As String, lead As Double, tone As Double, tail As Double) As String
        Dim path = IO.Path.Combine(folder, "burst.wav")
        Using w As New WaveFileWriter(path, New WaveFormat(48000, 16, 1))
            Dim total = CInt((lead + tone + tail) * 48000)
            For i = 0 To total - 1
                Dim t = i / 48000.0
                Dim v = If(t >= lead AndAlso t < lead + tone, 0.5 * Math.Sin(2 * Math.PI * 440 * t), 0.0)
                w.WriteSample(CSng(v))
            Next
        End Using
        Return path
    End Function

    Private Shared ReadOnly folders As New List(Of String)

    Private Shared Function NewFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "schedrec-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        folders.Add(folder)
        Return folder
    End Function

    ''' <summary>WAV files in the folder whose export has finished (header holds the data length).</summary>
    Private Shared Function Finished(folder As String) As String()
        Return Directory.GetFiles(folder, "*.wav").Where(
            Function(p)
                Try
                    Using r As New WaveFileReader(p)
                        Return r.Length > 0
                    End Using
                Catch
                    Return False
                End Try
            End Function).OrderBy(Function(p) File.GetLastWriteTime(p)).ToArray()
    End Function

    ''' <summary>Peak of the whole file and of its first seconds, and its duration.</summary>
    Private Shared Function Measure(path As String, Optional headSeconds As Double = 0.3) As (Duration As Double, Peak As Single, HeadPeak As Single)
        Using r As New WaveFileReader(path)
            Dim sp = r.ToSampleProvider()
            Dim buf(4799) As Single
            Dim peak As Single = 0, head As Single = 0
            Dim pos As Long = 0
            Dim headSamples = CLng(headSeconds * sp.WaveFormat.SampleRate * sp.WaveFormat.Channels)
            Dim n = sp.Read(buf, 0, buf.Length)
            While n > 0
                For i = 0 To n - 1
                    Dim a = Math.Abs(buf(i))
                    If a > peak Then peak = a
                    If pos + i < headSamples AndAlso a > head Then head = a
                Next
                pos += n
                n = sp.Read(buf, 0, buf.Length)
            End While
            Return (r.TotalTime.TotalSeconds, peak, head)
        End Using
    End Function

    ''' <summary>Main window shown, recording into <paramref name="folder"/> as WAV, merged.</summary>
    Private Shared Function OpenMain(folder As String) As Form1
        ' A recovery offer for a session left in the temp folder is put off ("decide later").
        Dim form As New Form1()
        Answering(DialogResult.Cancel, Sub() form.Show())
        Application.DoEvents()
        DirectCast(Field(form, "txtCartella"), TextBox).Text = folder
        Dim formats = DirectCast(Field(form, "cboFormato"), ComboBox)
        formats.Items.Clear()
        formats.Items.Add("WAV")
        formats.SelectedIndex = 0
        Return form
    End Function

    ''' <summary>Stops what the test left running.</summary>
    Private Shared Sub CloseMain(form As Form1)
        If form Is Nothing Then Return
        Try
            DirectCast(Field(form, "scheduleTimer"), Timer)?.Stop()
            Dim engine = DirectCast(Field(form, "engine"), AudioEngine)
            If engine.IsRecording Then Click(form, "BtnStop_Click")
            ' The export runs on its own thread and clears the session's recovery data at the end,
            ' so no later start is offered a recovery.
            Pump(Function() Not engine.IsRecording AndAlso Not CBool(Field(engine, "stopping")), 15000)
        Finally
            form.Dispose()
        End Try
    End Sub

    ''' <summary>Puts the shared settings back and removes the tests' folders.</summary>
    Private Shared Sub ResetSettings()
        Settings.AutoRecMode = "Disabled"
        Settings.AutoRecStartBehavior = "Manual"
        Settings.AutoRecStopDelayMs = 2000
        Settings.AutoRecPreRollMs = 500
        Settings.AutoRecInactivityTimeoutMin = 10
        Settings.AutoRecEnableAnnouncements = True
        Settings.AutoRecStartThresholdDb = -40
        Settings.AutoRecStopThresholdDb = -50
        For i = 1 To 10
            Settings($"Schedule{i}") = ""
        Next
        Settings.Save()
        Environment.SetEnvironmentVariable("STANDIN_MIC1_WAV", Nothing)
        For Each folder In folders
            Try : Directory.Delete(folder, True) : Catch : End Try
        Next
        folders.Clear()
    End Sub

    Private Shared Sub UseAutoRec(mode As String, Optional timeoutMin As Integer = 10)
        Settings.AutoRecMode = mode
        Settings.AutoRecStopDelayMs = 300
        Settings.AutoRecPreRollMs = 500
        Settings.AutoRecStartThresholdDb = -40
        Settings.AutoRecStopThresholdDb = -50
        Settings.AutoRecInactivityTimeoutMin = timeoutMin
        Settings.Save()
    End Sub

    ' ===== 1. Scheduler window =====

    <Fact>
    Public Sub SchedulerWindowAddsEditsTogglesAndDeletesWithOverlapCheck()
        Dim list As New List(Of ScheduleItem)
        Using dlg As New FormScheduler(list)
            dlg.Show()
            Application.DoEvents()
            Dim pnl = DirectCast(Field(dlg, "pnlEdit"), Panel)
            Dim lv = DirectCast(Field(dlg, "lvSchedules"), ListView)
            Dim start = Date.Today.AddDays(2).AddHours(10)
            Dim fill = Sub(name As String, at As Date)
                           DirectCast(Field(dlg, "txtName"), TextBox).Text = name
                           DirectCast(Field(dlg, "dtpStartDate"), DateTimePicker).Value = at.Date
                           DirectCast(Field(dlg, "cboHour"), ComboBox).SelectedIndex = at.Hour
                           DirectCast(Field(dlg, "cboMinute"), ComboBox).SelectedIndex = at.Minute
                           DirectCast(Field(dlg, "cboSecond"), ComboBox).SelectedIndex = 0
                           DirectCast(Field(dlg, "numDuration"), NumericUpDown).Value = 30
                       End Sub
            Dim selectRow = Sub(item As ScheduleItem)
                                For Each row As ListViewItem In lv.Items
                                    row.Selected = row.Tag Is item
                                Next
                            End Sub

            ' New: the edit panel comes up over the list.
            Click(dlg, "BtnNew_Click")
            Assert.True(pnl.Visible)
            Assert.Equal(0, dlg.Controls.GetChildIndex(pnl))
            fill("Morning", start)
            Answering(DialogResult.OK, Sub() Click(dlg, "BtnSave_Click"))
            Assert.Single(list)
            Assert.False(pnl.Visible)
            Assert.Equal("Morning", lv.Items(0).Text)
            Assert.Equal(Localization.T("Scheduler_TimeLeft_Days", Math.Floor((start - Date.Now).TotalDays)), lv.Items(0).SubItems(5).Text)

            ' Edit by double-click: weekly on the start's weekday, with an end date.
            selectRow(list(0))
            Run(dlg, "LvSchedules_DoubleClick", lv, EventArgs.Empty)
            Assert.True(pnl.Visible)
            Assert.Equal("Morning", DirectCast(Field(dlg, "txtName"), TextBox).Text)
            DirectCast(Field(dlg, "optRecurring"), RadioButton).Checked = True
            DirectCast(Field(dlg, "clbDays"), CheckedListBox).SetItemChecked((CInt(start.DayOfWeek) + 6) Mod 7, True)
            DirectCast(Field(dlg, "chkHasEndDate"), CheckBox).Checked = True
            DirectCast(Field(dlg, "dtpEndDate"), DateTimePicker).Value = Date.Today.AddDays(20)
            Answering(DialogResult.OK, Sub() Click(dlg, "BtnSave_Click"))
            Assert.Single(list)
            Assert.True(list(0).IsRecurring)
            Assert.Equal({start.DayOfWeek}, list(0).RecurrenceDays.ToArray())
            Assert.Equal(Date.Today.AddDays(20), list(0).EndDate.Value)

            ' Overlap: a single one inside the weekly slot is refused; one starting at its end is not.
            Click(dlg, "BtnNew_Click")
            fill("Clash", start.AddMinutes(10))
            Answering(DialogResult.OK, Sub() Click(dlg, "BtnSave_Click"))
            Assert.Single(list)
            fill("After", start.AddMinutes(30))
            Answering(DialogResult.OK, Sub() Click(dlg, "BtnSave_Click"))
            Assert.Equal(2, list.Count)

            ' Disable keeps the row so it can be enabled again.
            Dim weekly = list(0)
            selectRow(weekly)
            Answering(DialogResult.OK, Sub() Click(dlg, "BtnToggle_Click"))
            Assert.False(weekly.IsEnabled)
            Assert.Contains(lv.Items.Cast(Of ListViewItem)(), Function(r) r.Tag Is weekly)
            selectRow(weekly)
            Answering(DialogResult.OK, Sub() Click(dlg, "BtnToggle_Click"))
            Assert.True(weekly.IsEnabled)

            ' Delete asks first: No keeps it, Yes removes it.
            Dim after = list(1)
            selectRow(after)
            Answering(DialogResult.No, Sub() Click(dlg, "BtnDelete_Click"))
            Assert.Equal(2, list.Count)
            selectRow(after)
            Answering(DialogResult.Yes, Sub() Click(dlg, "BtnDelete_Click"))
            Assert.Equal({weekly}, list.ToArray())
        End Using
    End Sub

    ' ===== 2. Scheduled recording =====

    <Fact>
    Public Sub ScheduledRecordingStartsAtItsTimeStopsAfterItsDurationAndIsExported()
        ResetSettings()
        Dim folder = NewFolder()
        Dim form As Form1 = Nothing
        Try
            Environment.SetEnvironmentVariable("STANDIN_MIC1_WAV", MakeBurstWav(folder, 0, 2, 0))
            Dim out = Path.Combine(folder, "out")
            Directory.CreateDirectory(out)
            form = OpenMain(out)
            Dim schedules = DirectCast(Field(form, "schedules"), List(Of ScheduleItem))
            Dim item As New ScheduleItem With {.Name = "Single", .StartTime = Date.Now.AddSeconds(2), .DurationMinutes = 1}
            schedules.Add(item)

            ' Form1's own schedule timer starts it at its time; a single one is then removed.
            Assert.True(Pump(Function() CBool(Field(form, "isRecordingUI")), 8000))
            Dim started = Date.Now
            Assert.DoesNotContain(item, schedules)
            Assert.Equal("", Settings.Schedule1)
            ' The stop tick skips the minute DurationMinutes + 1 of the hour (left as found);
            ' the tick reads the item again, so keep that minute out of reach.
            item.DurationMinutes = 100

            Assert.True(Pump(Function() Finished(out).Length = 1, 80000))
            Dim m = Measure(Finished(out)(0))
            Assert.InRange(m.Duration, 58.0, 62.0)
            Assert.InRange(m.Peak, 0.3F, 1.0F)
            Assert.InRange((Date.Now - started).TotalSeconds, 59.0, 75.0)
        Finally
            CloseMain(form)
            ResetSettings()
        End Try
    End Sub

    <Fact>
    Public Sub RecurringScheduleKeepsItsNextRunAcrossRestartAndEarlyWarningIsSpoken()
        ResetSettings()
        Dim folder = NewFolder()
        Dim form As Form1 = Nothing, reopened As Form1 = Nothing
        Try
            Environment.SetEnvironmentVariable("STANDIN_MIC1_WAV", MakeBurstWav(folder, 0, 2, 0))
            form = OpenMain(folder)
            DirectCast(Field(form, "scheduleTimer"), Timer).Stop()
            Dim schedules = DirectCast(Field(form, "schedules"), List(Of ScheduleItem))
            Dim engine = DirectCast(Field(form, "engine"), AudioEngine)

            ' Five minutes before a schedule, a manual recording hears the warning.
            Dim soon As New ScheduleItem With {.Name = "Soon", .StartTime = Date.Now.AddSeconds(300), .DurationMinutes = 1}
            schedules.Add(soon)
            Click(form, "BtnAvvia_Click")
            Assert.True(engine.IsRecording)
            Run(form, "CheckSchedules", Nothing, EventArgs.Empty)
            Assert.Equal(Localization.T("Schedule_EarlyWarning", "Soon"), Field(form, "lastAnnounce"))
            ' The next tick, still inside the warning window, does not say it again.
            SetField(form, "lastAnnounce", Nothing)
            Run(form, "CheckSchedules", Nothing, EventArgs.Empty)
            Assert.Null(Field(form, "lastAnnounce"))
            Click(form, "BtnStop_Click")
            Assert.True(Pump(Function() Not CBool(Field(form, "isRecordingUI")), 10000))
            schedules.Remove(soon)

            ' A weekly one stays after it runs and is saved with its recurrence.
            Dim weekly As New ScheduleItem With {.Name = "Weekly", .StartTime = Date.Now, .DurationMinutes = 1, .IsRecurring = True}
            weekly.RecurrenceDays.Add(Date.Today.DayOfWeek)
            schedules.Add(weekly)
            Run(form, "TriggerScheduledRecording", weekly)
            Assert.True(engine.IsRecording)
            Assert.Contains(weekly, schedules)
            Assert.NotNull(weekly.LastExecutionTime)
            Assert.StartsWith("Weekly|", Settings.Schedule1)
            Click(form, "BtnStop_Click")
            Assert.True(Pump(Function() Not CBool(Field(form, "isRecordingUI")), 10000))

            ' A restart reads it back from Schedule1; its next run is a week later at the same time.
            reopened = OpenMain(folder)
            DirectCast(Field(reopened, "scheduleTimer"), Timer).Stop()
            Dim loaded = DirectCast(Field(reopened, "schedules"), List(Of ScheduleItem)).Single()
            Assert.True(loaded.IsRecurring)
            Dim slot = weekly.StartTime
            Assert.Equal(Date.Today.AddDays(7).Add(New TimeSpan(slot.Hour, slot.Minute, 0)), loaded.GetNextExecution(Date.Now).Value)
        Finally
            CloseMain(reopened)
            CloseMain(form)
            ResetSettings()
        End Try
    End Sub

    ' ===== 3. Auto-recording window =====

    <Fact>
    Public Sub AutoRecordingWindowSavesOnOkRestoresDefaultsAndTriggerTestShowsTheMicrophone()
        ResetSettings()
        Dim folder = NewFolder()
        Dim main As Form1 = Nothing
        Try
            Environment.SetEnvironmentVariable("STANDIN_MIC1_WAV", MakeBurstWav(folder, 0, 2, 0))
            main = OpenMain(folder)
            Using dlg As New FormAutoRecording()
                dlg.Owner = main
                dlg.Show()
                Application.DoEvents()
                DirectCast(Field(dlg, "cboMode"), ComboBox).SelectedIndex = 2
                DirectCast(Field(dlg, "chkAutoStart"), CheckBox).Checked = True
                DirectCast(Field(dlg, "numStopDelay"), NumericUpDown).Value = 1500
                DirectCast(Field(dlg, "numPreRoll"), NumericUpDown).Value = 300
                DirectCast(Field(dlg, "numInactivityTimeout"), NumericUpDown).Value = 5
                DirectCast(Field(dlg, "chkAnnouncements"), CheckBox).Checked = False
                Click(dlg, "BtnOK_Click")
                Assert.Equal("AutoPause", Settings.AutoRecMode)
                Assert.Equal("Automatic", Settings.AutoRecStartBehavior)
                Assert.Equal(1500, Settings.AutoRecStopDelayMs)
                Assert.Equal(300, Settings.AutoRecPreRollMs)
                Assert.Equal(5, Settings.AutoRecInactivityTimeoutMin)
                Assert.False(Settings.AutoRecEnableAnnouncements)

                Click(dlg, "BtnRestoreDefaults_Click")
                Assert.Equal(0, DirectCast(Field(dlg, "cboMode"), ComboBox).SelectedIndex)
                Assert.Equal(2000D, DirectCast(Field(dlg, "numStopDelay"), NumericUpDown).Value)
                Assert.Equal(500D, DirectCast(Field(dlg, "numPreRoll"), NumericUpDown).Value)
                Assert.True(DirectCast(Field(dlg, "chkAnnouncements"), CheckBox).Checked)

                ' Trigger test: the tone at half scale (-6 dB) passes -40 dB.
                Dim status = DirectCast(Field(dlg, "lblTestStatus"), Label)
                Dim bar = DirectCast(Field(dlg, "pbarTestLevel"), ProgressBar)
                Click(dlg, "BtnStartTest_Click")
                Assert.True(Pump(Function() status.Text = Localization.T("FormAutoRec_TestTriggered") AndAlso bar.Value > 80, 5000))
                Click(dlg, "BtnStopTest_Click")
                Assert.Equal(0, bar.Value)
            End Using
        Finally
            CloseMain(main)
            ResetSettings()
        End Try
    End Sub

    <Fact>
    Public Sub AutoRecordingWindowStaysOpenWithItsEntriesWhenOkIsRefused()
        ResetSettings()
        Using dlg As New FormAutoRecording(), answerer As New Timer With {.Interval = 50}, later As New Timer With {.Interval = 500}
            Dim btnOK = DirectCast(Field(dlg, "btnOK"), Button)
            Dim trkStop = DirectCast(Field(dlg, "trkStopThreshold"), TrackBar)
            Dim openAfterRefusal = False
            ' The warning box is answered; the window itself is left alone.
            AddHandler answerer.Tick, Sub()
                                          For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x IsNot dlg AndAlso x.Modal).ToList()
                                              f.DialogResult = DialogResult.OK
                                          Next
                                      End Sub
            AddHandler dlg.Shown, Sub()
                                      trkStop.Value = -30 ' above the start threshold (-40)
                                      answerer.Start()
                                      btnOK.PerformClick()
                                      later.Start()
                                  End Sub
            AddHandler later.Tick, Sub()
                                       later.Stop()
                                       openAfterRefusal = dlg.Visible AndAlso trkStop.Value = -30
                                       trkStop.Value = -45
                                       btnOK.PerformClick()
                                   End Sub
            Assert.Equal(DialogResult.OK, dlg.ShowDialog())
            Assert.True(openAfterRefusal)
            Assert.Equal(-45.0F, Settings.AutoRecStopThresholdDb)
        End Using
        ResetSettings()
    End Sub

    ' ===== 4. Auto-start =====

    <Fact>
    Public Sub AutoStartExportsEachSoundWithItsPreRollAndWaitsAgain()
        ResetSettings()
        Dim folder = NewFolder()
        Dim form As Form1 = Nothing
        Try
            Environment.SetEnvironmentVariable("STANDIN_MIC1_WAV", MakeBurstWav(folder, 1.0, 1.0, 1.5))
            UseAutoRec("AutoStart")
            Dim out = Path.Combine(folder, "out")
            Directory.CreateDirectory(out)
            form = OpenMain(out)
            Click(form, "BtnAvvia_Click")

            ' Two sounds give two files while the recording goes on waiting.
            Assert.True(Pump(Function() Finished(out).Length >= 2, 15000))
            Assert.True(DirectCast(Field(form, "engine"), AudioEngine).IsRecording)
            For Each f In Finished(out).Take(2)
                ' 0.5 s pre-roll (the silence before the sound) + 1 s tone + 0.3 s stop delay.
                Dim m = Measure(f)
                Assert.InRange(m.Duration, 1.6, 2.6)
                Assert.InRange(m.Peak, 0.3F, 1.0F)
                Assert.InRange(m.HeadPeak, 0.0F, 0.01F)
            Next
        Finally
            CloseMain(form)
            ResetSettings()
        End Try
    End Sub

    ' ===== 5. Auto-pause =====

    <Fact>
    Public Sub AutoPauseLeavesTheSilenceOutOfOneFile()
        ResetSettings()
        Dim folder = NewFolder()
        Dim form As Form1 = Nothing
        Try
            Environment.SetEnvironmentVariable("STANDIN_MIC1_WAV", MakeBurstWav(folder, 1.0, 1.0, 1.5))
            UseAutoRec("AutoPause")
            Dim out = Path.Combine(folder, "out")
            Directory.CreateDirectory(out)
            form = OpenMain(out)
            Dim engine = DirectCast(Field(form, "engine"), AudioEngine)
            Click(form, "BtnAvvia_Click")
            Dim wall = Stopwatch.StartNew()
            ' Sound, silence (paused), sound again with its pre-roll, silence (paused again).
            Assert.True(Pump(Function() engine.IsPaused, 5000))
            Assert.True(Pump(Function() Not engine.IsPaused, 5000))
            Assert.True(Pump(Function() engine.IsPaused, 5000))
            Pump(Function() False, 800)
            wall.Stop()
            Click(form, "BtnStop_Click")

            Assert.True(Pump(Function() Finished(out).Length = 1, 10000))
            Assert.Single(Directory.GetFiles(out, "*.wav"))
            Dim m = Measure(Finished(out)(0))
            Assert.InRange(m.Peak, 0.3F, 1.0F)
            Assert.InRange(m.Duration, 2.0, wall.Elapsed.TotalSeconds - 1.5)
        Finally
            CloseMain(form)
            ResetSettings()
        End Try
    End Sub

    ' ===== 6. Start behaviour Automatic =====

    <Fact>
    Public Sub AutomaticStartBehaviourStartsTheRecordingAfterOk()
        ResetSettings()
        Dim folder = NewFolder()
        Dim form As Form1 = Nothing
        Try
            UseAutoRec("AutoStart")
            Settings.AutoRecStartBehavior = "Automatic"
            Settings.Save()
            form = OpenMain(folder)
            ' The user presses OK in the auto-recording window.
            Dim pressOk As New Timer With {.Interval = 100}
            AddHandler pressOk.Tick, Sub()
                                         For Each dlg In Application.OpenForms.OfType(Of FormAutoRecording)().ToList()
                                             DirectCast(Field(dlg, "btnOK"), Button).PerformClick()
                                         Next
                                     End Sub
            pressOk.Start()
            Run(form, "OpenAutoRecording")
            pressOk.Dispose()
            Assert.False(CBool(Field(form, "isRecordingUI")))
            Assert.True(Pump(Function() CBool(Field(form, "isRecordingUI")), 6000))
            Assert.True(DirectCast(Field(form, "engine"), AudioEngine).IsRecording)
        Finally
            CloseMain(form)
            ResetSettings()
        End Try
    End Sub

    ' ===== 7. Inactivity timeout =====

    <Fact>
    Public Sub InactivityTimeoutStopsAnAutoRecordingThatHearsNothing()
        ResetSettings()
        Dim folder = NewFolder()
        Dim form As Form1 = Nothing
        Try
            UseAutoRec("AutoStart", timeoutMin:=1)
            form = OpenMain(folder)
            Dim engine = DirectCast(Field(form, "engine"), AudioEngine)
            Click(form, "BtnAvvia_Click")
            Assert.True(engine.IsRecording)

            ' Two silent minutes have passed when the engine's periodic check runs.
            SetField(engine, "inactivityStartTime", Date.Now.AddMinutes(-2))
            Run(engine, "CheckInactivityTimeout", New Object() {Nothing})
            Assert.True(Pump(Function() Not engine.IsRecording AndAlso Not CBool(Field(form, "isRecordingUI")), 6000))
            Assert.Empty(Directory.GetFiles(folder, "*.wav"))
        Finally
            CloseMain(form)
            ResetSettings()
        End Try
    End Sub

    ' ===== Rules the jobs rest on =====

    <Fact>
    Public Sub NextExecutionFollowsWeekdaysEndDateAndSingleState()
        ' 1 January 2025 is a Wednesday.
        Dim wed10 = New Date(2025, 1, 1, 10, 0, 0)
        Dim weekly As New ScheduleItem With {.StartTime = New Date(2024, 12, 1, 9, 0, 0), .IsRecurring = True}
        weekly.RecurrenceDays.AddRange({DayOfWeek.Wednesday, DayOfWeek.Friday})
        Assert.Equal(New Date(2025, 1, 3, 9, 0, 0), weekly.GetNextExecution(wed10).Value)
        Assert.Equal(New Date(2025, 1, 1, 9, 0, 0), weekly.GetNextExecution(wed10.AddHours(-2)).Value)
        weekly.EndDate = New Date(2025, 1, 3)
        Assert.Equal(New Date(2025, 1, 3, 9, 0, 0), weekly.GetNextExecution(wed10).Value)
        weekly.EndDate = New Date(2025, 1, 2)
        Assert.Null(weekly.GetNextExecution(wed10))

        Dim once As New ScheduleItem With {.StartTime = wed10.AddHours(1)}
        Assert.Equal(wed10.AddHours(1), once.GetNextExecution(wed10).Value)
        Assert.Equal(Date.MinValue, once.GetNextExecution(wed10.AddHours(2)).Value)
        once.MarkAsExecuted()
        Assert.False(once.IsEnabled)
        Assert.Null(once.GetNextExecution(wed10))
    End Sub

    <Fact>
    Public Sub ScheduleComesBackFromItsSettingsString()
        Dim weekly As New ScheduleItem With {.Name = "Radio", .StartTime = New Date(2025, 3, 4, 18, 30, 0), .DurationMinutes = 45, .IsRecurring = True, .EndDate = New Date(2025, 6, 30)}
        weekly.RecurrenceDays.AddRange({DayOfWeek.Monday, DayOfWeek.Sunday})
        Dim back = ScheduleItem.FromSettingsString(weekly.ToSettingsString())
        Assert.Equal("Radio", back.Name)
        Assert.Equal(weekly.StartTime, back.StartTime)
        Assert.Equal(45, back.DurationMinutes)
        Assert.True(back.IsRecurring)
        Assert.Equal({DayOfWeek.Monday, DayOfWeek.Sunday}, back.RecurrenceDays.ToArray())
        Assert.Equal(New Date(2025, 6, 30), back.EndDate.Value)

        Dim done As New ScheduleItem With {.Name = "Once", .StartTime = New Date(2025, 3, 4, 8, 0, 0)}
        done.MarkAsExecuted()
        back = ScheduleItem.FromSettingsString(done.ToSettingsString())
        Assert.False(back.IsRecurring)
        Assert.True(back.HasBeenExecuted)
        Assert.False(back.IsEnabled)
        Assert.Null(ScheduleItem.FromSettingsString("broken"))
    End Sub

    <Fact>
    Public Sub OverlapCheckUsesHalfOpenTimesAndWeekdays()
        Using dlg As New FormScheduler(New List(Of ScheduleItem))
            Dim conflict = Function(start As Date, minutes As Integer, existing As ScheduleItem, recurring As Boolean) _
                CBool(Run(dlg, "HasTimeConflict", start, start.AddMinutes(minutes), existing, recurring))
            ' Wednesday 1 January 2025, 10:00-11:00.
            Dim once As New ScheduleItem With {.StartTime = New Date(2025, 1, 1, 10, 0, 0), .DurationMinutes = 60}
            Assert.False(conflict(New Date(2025, 1, 1, 11, 0, 0), 60, once, False))
            Assert.True(conflict(New Date(2025, 1, 1, 10, 59, 0), 30, once, False))

            Dim weekly As New ScheduleItem With {.StartTime = New Date(2024, 12, 2, 10, 0, 0), .DurationMinutes = 60, .IsRecurring = True}
            weekly.RecurrenceDays.Add(DayOfWeek.Wednesday)
            Assert.True(conflict(New Date(2025, 1, 8, 10, 30, 0), 60, weekly, False))
            Assert.False(conflict(New Date(2025, 1, 9, 10, 30, 0), 60, weekly, False))

            ' A new weekly one takes its days from the form.
            DirectCast(Field(dlg, "clbDays"), CheckedListBox).SetItemChecked(2, True)
            Assert.True(conflict(New Date(2025, 1, 6, 10, 30, 0), 60, once, True))
            Assert.True(conflict(New Date(2025, 1, 6, 9, 30, 0), 60, weekly, True))
            Assert.False(conflict(New Date(2025, 1, 6, 11, 0, 0), 60, weekly, True))
        End Using
    End Sub

    <Fact>
    Public Sub TriggerNeedsSustainedSoundAndReleasesOnlyAfterQuietStopDelay()
        Dim detector As New TriggerDetector(-40, -50, 150)
        Dim activated = 0, released = 0
        AddHandler detector.TriggerActivated, Sub() activated += 1
        AddHandler detector.TriggerReleased, Sub() released += 1
        Dim feed = Sub(level As Single, ms As Integer)
                       Dim sw = Stopwatch.StartNew()
                       Do
                           detector.ProcessBuffer({level, -level}, 2, 2)
                           Threading.Thread.Sleep(10)
                       Loop While sw.ElapsedMilliseconds < ms
                   End Sub

        ' A click shorter than the arming time does not trigger.
        detector.ProcessBuffer({0.5F}, 1, 1)
        detector.ProcessBuffer({0.0F}, 1, 1)
        Assert.Equal(TriggerDetector.DetectorState.Idle, detector.CurrentState)
        feed(0.5F, 120)
        Assert.Equal(1, activated)
        ' Between the two thresholds (-45 dB) the trigger holds past the stop delay.
        feed(0.0056F, 300)
        Assert.Equal(0, released)
        feed(0.0F, 300)
        Assert.Equal(1, released)
        Assert.Equal(1, activated)
    End Sub

End Class
