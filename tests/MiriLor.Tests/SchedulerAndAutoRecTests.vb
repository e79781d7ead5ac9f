Imports System.IO
Imports NAudio.Wave

''' <summary>
''' Scheduler window, scheduled recording, auto-recording window and the voice-triggered modes,
''' driven through Form1, FormScheduler and FormAutoRecording as a user drives them.
''' </summary>
Public Class SchedulerAndAutoRecTests
    Inherits ProgramTest

    ' ===== Helpers =====

    Private Shared Sub Click(target As Object, handler As String)
        Run(target, handler, Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>The main microphone plays silence, a half-scale 440 Hz tone, silence (seconds).</summary>
    Private Sub Burst(lead As Double, tone As Double, tail As Double)
        Environment.SetEnvironmentVariable("STANDIN_MIC1_WAV", WriteTone(Path.Combine(work, "burst.wav"), lead + tone + tail, 0.5, {440}, fromS:=lead, toS:=lead + tone))
    End Sub

    ''' <summary>WAV files in the recording folder whose export has finished (header holds the data length).</summary>
    Private Function Finished() As String()
        Return Directory.GetFiles(outDir, "*.wav").Where(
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

    Private Sub UseAutoRec(mode As String, Optional timeoutMin As Integer = 10)
        settings.AutoRecMode = mode
        settings.AutoRecStopDelayMs = 300
        settings.AutoRecPreRollMs = 500
        settings.AutoRecStartThresholdDb = -40
        settings.AutoRecStopThresholdDb = -50
        settings.AutoRecInactivityTimeoutMin = timeoutMin
        settings.Save()
    End Sub

    ' ===== 1. Scheduler window =====

    <Fact>
    Public Sub SchedulerWindowAddsEditsTogglesAndDeletesWithOverlapCheck()
        Dim list As New List(Of ScheduleItem)
        Using dlg As New FormScheduler(list)
            dlg.Show()
            Application.DoEvents()
            Dim pnl = Field(Of Panel)(dlg, "pnlEdit")
            Dim lv = Field(Of ListView)(dlg, "lvSchedules")
            Dim start = Date.Today.AddDays(2).AddHours(10)
            Dim fill = Sub(name As String, at As Date)
                           Field(Of TextBox)(dlg, "txtName").Text = name
                           Field(Of DateTimePicker)(dlg, "dtpStartDate").Value = at.Date
                           Field(Of ComboBox)(dlg, "cboHour").SelectedIndex = at.Hour
                           Field(Of ComboBox)(dlg, "cboMinute").SelectedIndex = at.Minute
                           Field(Of ComboBox)(dlg, "cboSecond").SelectedIndex = 0
                           Field(Of NumericUpDown)(dlg, "numDuration").Value = 30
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
            Answering(Sub() Click(dlg, "BtnSave_Click"))
            Assert.Single(list)
            Assert.False(pnl.Visible)
            Assert.Equal("Morning", lv.Items(0).Text)
            Assert.Equal(Localization.T("Scheduler_TimeLeft_Days", Math.Floor((start - Date.Now).TotalDays)), lv.Items(0).SubItems(5).Text)

            ' Edit by double-click: weekly on the start's weekday, with an end date.
            selectRow(list(0))
            Run(dlg, "LvSchedules_DoubleClick", lv, EventArgs.Empty)
            Assert.True(pnl.Visible)
            Assert.Equal("Morning", Field(Of TextBox)(dlg, "txtName").Text)
            Field(Of RadioButton)(dlg, "optRecurring").Checked = True
            Field(Of CheckedListBox)(dlg, "clbDays").SetItemChecked((CInt(start.DayOfWeek) + 6) Mod 7, True)
            Field(Of CheckBox)(dlg, "chkHasEndDate").Checked = True
            Field(Of DateTimePicker)(dlg, "dtpEndDate").Value = Date.Today.AddDays(20)
            Answering(Sub() Click(dlg, "BtnSave_Click"))
            Assert.Single(list)
            Assert.True(list(0).IsRecurring)
            Assert.Equal({start.DayOfWeek}, list(0).RecurrenceDays.ToArray())
            Assert.Equal(Date.Today.AddDays(20), list(0).EndDate.Value)

            ' Overlap: a single one inside the weekly slot is refused; one starting at its end is not.
            Click(dlg, "BtnNew_Click")
            fill("Clash", start.AddMinutes(10))
            Answering(Sub() Click(dlg, "BtnSave_Click"))
            Assert.Single(list)
            fill("After", start.AddMinutes(30))
            Answering(Sub() Click(dlg, "BtnSave_Click"))
            Assert.Equal(2, list.Count)

            ' Disable keeps the row so it can be enabled again.
            Dim weekly = list(0)
            selectRow(weekly)
            Answering(Sub() Click(dlg, "BtnToggle_Click"))
            Assert.False(weekly.IsEnabled)
            Assert.Contains(lv.Items.Cast(Of ListViewItem)(), Function(r) r.Tag Is weekly)
            selectRow(weekly)
            Answering(Sub() Click(dlg, "BtnToggle_Click"))
            Assert.True(weekly.IsEnabled)

            ' Delete asks first: No keeps it, Yes removes it.
            Dim after = list(1)
            selectRow(after)
            Answering(Sub() Click(dlg, "BtnDelete_Click"), Reply(DialogResult.No))
            Assert.Equal(2, list.Count)
            selectRow(after)
            Answering(Sub() Click(dlg, "BtnDelete_Click"), Reply(DialogResult.Yes))
            Assert.Equal({weekly}, list.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub SchedulerRefusesAnItemRunningPastMidnightIntoAnother()
        Dim day = Date.Today.AddDays(2)
        Dim list As New List(Of ScheduleItem) From {New ScheduleItem With {.Name = "Night", .StartTime = day.AddHours(23.5),
            .DurationMinutes = 20, .IsEnabled = True, .IsRecurring = True, .RecurrenceDays = New List(Of DayOfWeek) From {day.DayOfWeek}}}
        Using dlg As New FormScheduler(list)
            dlg.Show()
            Application.DoEvents()
            Click(dlg, "BtnNew_Click")
            Field(Of TextBox)(dlg, "txtName").Text = "Late"
            Field(Of DateTimePicker)(dlg, "dtpStartDate").Value = day
            Field(Of ComboBox)(dlg, "cboHour").SelectedIndex = 22
            Field(Of ComboBox)(dlg, "cboMinute").SelectedIndex = 30
            Field(Of ComboBox)(dlg, "cboSecond").SelectedIndex = 0
            Field(Of NumericUpDown)(dlg, "numDuration").Value = 120
            ' 22:30 to 00:30, once and then weekly on the same day, covers the weekly 23:30 slot.
            Dim boxes = Answering(Sub() Click(dlg, "BtnSave_Click"))
            Assert.Single(list)
            Field(Of RadioButton)(dlg, "optRecurring").Checked = True
            Field(Of CheckedListBox)(dlg, "clbDays").SetItemChecked((CInt(day.DayOfWeek) + 6) Mod 7, True)
            boxes.AddRange(Answering(Sub() Click(dlg, "BtnSave_Click")))
            Assert.Single(list)
            Assert.All(boxes, Sub(b) Assert.Contains("Night", BoxText(b)))
        End Using
    End Sub

    ' ===== 2. Scheduled recording =====

    <Fact>
    Public Sub ScheduledRecordingStartsAtItsTimeStopsAfterItsDurationAndIsExported()
        Burst(0, 2, 0)
        Dim form = NewForm()
        Dim schedules = Field(Of List(Of ScheduleItem))(form, "schedules")
        ' A start inside a minute other than hh:59, so that its stop falls in the next minute.
        Dim at = Date.Now.AddSeconds(2)
        While at.Second < 5 OrElse at.Second > 50 OrElse at.Minute = 59
            at = at.AddSeconds(1)
        End While
        Dim item As New ScheduleItem With {.Name = "Single", .StartTime = at, .DurationMinutes = 1}
        schedules.Add(item)

        ' Form1's own schedule timer starts it at its time; a single one is then removed.
        Assert.True(Pump(70000, Function() Field(Of Boolean)(form, "isRecordingUI")))
        Dim started = Date.Now
        Assert.DoesNotContain(item, schedules)
        Assert.Equal("", settings.Schedule1)
        ' The stop falls in the minute DurationMinutes + 1 of the hour, as a one-minute schedule
        ' at hh:01 does (the stop tick reads the item again).
        item.DurationMinutes = at.AddMinutes(1).Minute - 1

        Assert.True(Pump(80000, Function() Finished().Length = 1))
        Assert.InRange(Duration(Finished()(0)), 58.0, 62.0)
        Assert.InRange(Peak(Finished()(0)), 0.3, 1.0)
        Assert.InRange((Date.Now - started).TotalSeconds, 59.0, 75.0)
    End Sub

    <Fact>
    Public Sub ScheduledStopLeavesTheManualRecordingStartedAfterTheUserStoppedTheScheduledOne()
        Burst(0, 2, 0)
        Dim form = NewForm()
        Field(Of Timer)(form, "scheduleTimer").Stop()
        Dim engine = Field(Of AudioEngine)(form, "engine")
        Dim clock = Stopwatch.StartNew()
        Run(form, "TriggerScheduledRecording", New ScheduleItem With {.Name = "Single", .StartTime = Date.Now, .DurationMinutes = 1})
        Assert.True(engine.IsRecording)

        ' The user stops it and starts a recording of their own before its minute is over.
        Click(form, "BtnStop_Click")
        Assert.True(Pump(10000, Function() Not Field(Of Boolean)(form, "isRecordingUI")))
        Click(form, "BtnAvvia_Click")
        Pump(CInt(63000 - clock.ElapsedMilliseconds))
        Assert.True(engine.IsRecording)
    End Sub

    <Fact>
    Public Sub RecurringScheduleKeepsItsNextRunAcrossRestartAndEarlyWarningIsSpoken()
        Burst(0, 2, 0)
        Dim form = NewForm()
        Field(Of Timer)(form, "scheduleTimer").Stop()
        Dim schedules = Field(Of List(Of ScheduleItem))(form, "schedules")
        Dim engine = Field(Of AudioEngine)(form, "engine")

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
        Assert.True(Pump(10000, Function() Not Field(Of Boolean)(form, "isRecordingUI")))
        schedules.Remove(soon)

        ' A weekly one stays after it runs and is saved with its recurrence.
        Dim weekly As New ScheduleItem With {.Name = "Weekly", .StartTime = Date.Now, .DurationMinutes = 1, .IsRecurring = True}
        weekly.RecurrenceDays.Add(Date.Today.DayOfWeek)
        schedules.Add(weekly)
        Run(form, "TriggerScheduledRecording", weekly)
        Assert.True(engine.IsRecording)
        Assert.Contains(weekly, schedules)
        Assert.NotNull(weekly.LastExecutionTime)
        Assert.StartsWith("Weekly|", settings.Schedule1)
        Click(form, "BtnStop_Click")
        Assert.True(Pump(10000, Function() Not Field(Of Boolean)(form, "isRecordingUI")))

        ' A restart reads it back from Schedule1; its next run is a week later at the same time.
        Dim reopened = NewForm()
        Field(Of Timer)(reopened, "scheduleTimer").Stop()
        Dim loaded = Field(Of List(Of ScheduleItem))(reopened, "schedules").Single()
        Assert.True(loaded.IsRecurring)
        Dim slot = weekly.StartTime
        Assert.Equal(Date.Today.AddDays(7).Add(New TimeSpan(slot.Hour, slot.Minute, 0)), loaded.GetNextExecution(Date.Now).Value)
    End Sub

    ' ===== 3. Auto-recording window =====

    <Fact>
    Public Sub AutoRecordingWindowSavesOnOkRestoresDefaultsAndTriggerTestShowsTheMicrophone()
        Burst(0, 2, 0)
        Dim main = NewForm()
        Using dlg As New FormAutoRecording()
            dlg.Owner = main
            dlg.Show()
            Application.DoEvents()
            Field(Of ComboBox)(dlg, "cboMode").SelectedIndex = 2
            Field(Of CheckBox)(dlg, "chkAutoStart").Checked = True
            Field(Of NumericUpDown)(dlg, "numStopDelay").Value = 1500
            Field(Of NumericUpDown)(dlg, "numPreRoll").Value = 300
            Field(Of NumericUpDown)(dlg, "numInactivityTimeout").Value = 5
            Field(Of CheckBox)(dlg, "chkAnnouncements").Checked = False
            Click(dlg, "BtnOK_Click")
            Assert.Equal("AutoPause", settings.AutoRecMode)
            Assert.Equal("Automatic", settings.AutoRecStartBehavior)
            Assert.Equal(1500, settings.AutoRecStopDelayMs)
            Assert.Equal(300, settings.AutoRecPreRollMs)
            Assert.Equal(5, settings.AutoRecInactivityTimeoutMin)
            Assert.False(settings.AutoRecEnableAnnouncements)

            Click(dlg, "BtnRestoreDefaults_Click")
            Assert.Equal(0, Field(Of ComboBox)(dlg, "cboMode").SelectedIndex)
            Assert.Equal(2000D, Field(Of NumericUpDown)(dlg, "numStopDelay").Value)
            Assert.Equal(500D, Field(Of NumericUpDown)(dlg, "numPreRoll").Value)
            Assert.True(Field(Of CheckBox)(dlg, "chkAnnouncements").Checked)

            ' Trigger test: the tone at half scale (-6 dB) passes -40 dB.
            Dim status = Field(Of Label)(dlg, "lblTestStatus")
            Dim bar = Field(Of ProgressBar)(dlg, "pbarTestLevel")
            Click(dlg, "BtnStartTest_Click")
            Assert.True(Pump(5000, Function() status.Text = Localization.T("FormAutoRec_TestTriggered") AndAlso bar.Value > 80))
            Click(dlg, "BtnStopTest_Click")
            Assert.Equal(0, bar.Value)
        End Using
    End Sub

    <Fact>
    Public Sub AutoRecordingWindowStaysOpenWithItsEntriesWhenOkIsRefused()
        Dim main = NewForm()
        Dim openAfterRefusal = False
        Using later As New Timer With {.Interval = 500}
            Answering(Sub() Field(Of ToolStripMenuItem)(main, "miAutoRecording").PerformClick(),
                      Sub(f)
                          If IsBox(f) Then CloseIt(f) : Return
                          Dim trkStop = Field(Of TrackBar)(f, "trkStopThreshold")
                          AddHandler later.Tick, Sub()
                                                     later.Stop()
                                                     openAfterRefusal = f.Visible AndAlso trkStop.Value = -30
                                                     trkStop.Value = -45
                                                     Field(Of Button)(f, "btnOK").PerformClick()
                                                 End Sub
                          trkStop.Value = -30 ' above the start threshold (-40): the warning box is answered
                          f.BeginInvoke(Sub() Field(Of Button)(f, "btnOK").PerformClick())
                          later.Start()
                      End Sub)
        End Using
        Assert.True(openAfterRefusal)
        Assert.Equal(-45.0F, settings.AutoRecStopThresholdDb)
    End Sub

    ' ===== 4. Auto-start =====

    <Fact>
    Public Sub AutoStartExportsEachSoundWithItsPreRollAndWaitsAgain()
        Burst(1.0, 1.0, 1.5)
        ' The system sound plays an 880 Hz tone at the same time: the loop track keeps in step.
        Environment.SetEnvironmentVariable("STANDIN_LOOPBACK_WAV", WriteTone(Path.Combine(work, "loop.wav"), 3.5, 0.5, {880, 880}, fromS:=1.0, toS:=2.0))
        UseAutoRec("AutoStart")
        Dim form = NewForm()
        Click(form, "BtnAvvia_Click")

        ' Two sounds give two files while the recording goes on waiting.
        Assert.True(Pump(15000, Function() Finished().Length >= 2))
        Assert.True(Field(Of AudioEngine)(form, "engine").IsRecording)
        For Each f In Finished().Take(2)
            ' 0.5 s pre-roll (the silence before the sound) + 1 s tone + 0.3 s stop delay.
            Assert.InRange(Duration(f), 1.6, 2.6)
            Assert.InRange(Peak(f), 0.3, 1.0)
            Assert.InRange(Peak(f, 0, 0.3), 0.0, 0.01)
            Assert.InRange(Level(f, 880, 0.6, 1.2), 0.2, 0.6)
        Next
    End Sub

    ''' <summary>
    ''' The mic muted while waiting: the sound still starts a segment, but none of it (pre-roll
    ''' included) reaches the file. Stop pressed during that segment's export ends the recording
    ''' once the export is done.
    ''' </summary>
    <Fact>
    Public Sub MutedMicLeavesNoPreRollAndStopDuringSegmentExportEndsTheRecording()
        Burst(1.0, 1.0, 1.5)
        UseAutoRec("AutoStart")
        Dim form = NewForm()
        Dim engine = Field(Of AudioEngine)(form, "engine")
        Click(form, "BtnAvvia_Click")
        Field(Of CheckBox)(form, "chkMuteMic").Checked = True

        Assert.True(Pump(10000, Function() Field(Of Boolean)(engine, "stopping")))
        Click(form, "BtnStop_Click")
        Assert.True(Pump(15000, Function() Field(Of Button)(form, "btnAvvia").Enabled AndAlso Not engine.IsRecording))
        Assert.InRange(Peak(Assert.Single(Finished())), 0.0, 0.01)
    End Sub

    ' ===== 5. Auto-pause =====

    <Fact>
    Public Sub AutoPauseLeavesTheSilenceOutOfOneFile()
        Burst(1.0, 1.0, 1.5)
        UseAutoRec("AutoPause")
        Dim form = NewForm()
        Dim engine = Field(Of AudioEngine)(form, "engine")
        Click(form, "BtnAvvia_Click")
        Dim wall = Stopwatch.StartNew()
        ' Sound, silence (paused), sound again with its pre-roll, silence (paused again).
        Assert.True(Pump(5000, Function() engine.IsPaused))
        Assert.True(Pump(5000, Function() Not engine.IsPaused))
        Assert.True(Pump(5000, Function() engine.IsPaused))
        Pump(800)
        wall.Stop()
        Click(form, "BtnStop_Click")

        Assert.True(Pump(10000, Function() Finished().Length = 1))
        Assert.Single(Directory.GetFiles(outDir, "*.wav"))
        Assert.InRange(Peak(Finished()(0)), 0.3, 1.0)
        Assert.InRange(Duration(Finished()(0)), 2.0, wall.Elapsed.TotalSeconds - 1.5)
    End Sub

    ' ===== 6. Start behaviour Automatic =====

    <Fact>
    Public Sub AutomaticStartBehaviourStartsTheRecordingAfterOk()
        UseAutoRec("AutoStart")
        settings.AutoRecStartBehavior = "Automatic"
        settings.Save()
        Dim form = NewForm()
        ' Menu -> auto-recording, and the user presses OK there.
        Answering(Sub() Field(Of ToolStripMenuItem)(form, "miAutoRecording").PerformClick(),
                  Sub(dlg) Field(Of Button)(dlg, "btnOK").PerformClick())
        Assert.True(Pump(6000, Function() Field(Of Boolean)(form, "isRecordingUI")))
        Assert.True(Field(Of AudioEngine)(form, "engine").IsRecording)
    End Sub

    ' ===== 7. Inactivity timeout =====

    <Fact>
    Public Sub InactivityTimeoutStopsAnAutoRecordingThatHearsNothing()
        UseAutoRec("AutoStart", timeoutMin:=1)
        Dim form = NewForm()
        Dim engine = Field(Of AudioEngine)(form, "engine")
        Click(form, "BtnAvvia_Click")
        Assert.True(engine.IsRecording)

        ' Two silent minutes have passed when the engine's periodic check runs.
        SetField(engine, "inactivityStartTime", Date.Now.AddMinutes(-2))
        Run(engine, "CheckInactivityTimeout", New Object() {Nothing})
        Assert.True(Pump(6000, Function() Not engine.IsRecording AndAlso Not Field(Of Boolean)(form, "isRecordingUI")))
        Assert.Empty(Directory.GetFiles(outDir, "*.wav"))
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
