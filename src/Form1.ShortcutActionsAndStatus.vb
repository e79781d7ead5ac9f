Imports System.IO
Imports System.Text
Imports System.Diagnostics
Imports System.Drawing
Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Configuration
Imports Newtonsoft.Json

Partial Public Class Form1
    Inherits System.Windows.Forms.Form
    Implements ILanguageAware


    ' Track schedules that have been skipped in this session (to avoid counting them again)

    ' Hotkey IDs

    ' Toggle Save Mode
    Private Sub ToggleSaveMode()
        ' Toggle between merged and separate file modes
        ' NOTE: This toggles between "Unified File" (merged) and "Separate Files" (separate) modes
        ' This is different from "Record" vs "Test" mode
        If IfRecordingBlockChange() Then
            SafeSpeak(Localization.T("Say_ChangeModeBlocked"))
            Return
        End If

        ' Ensure the save group is visible and re-parent radio buttons if necessary
        If grpSalvataggio IsNot Nothing Then
            If grpSalvataggio.Parent Is Nothing Then
                ' The group was removed, re-add it
                Me.Controls.Add(grpSalvataggio)
            End If

            grpSalvataggio.Visible = True
            grpSalvataggio.BringToFront()
            grpSalvataggio.PerformLayout()
        End If

        ' Re-parent radio buttons if they've been removed from the group
        If optUnito IsNot Nothing AndAlso optUnito.Parent IsNot grpSalvataggio Then
            grpSalvataggio.Controls.Add(optUnito)
        End If
        If optSeparato IsNot Nothing AndAlso optSeparato.Parent IsNot grpSalvataggio Then
            grpSalvataggio.Controls.Add(optSeparato)
        End If

        ' This flips optUnito, and optSeparato is set to the opposite: unchecking a radio button
        ' does not check its sibling. The announcement below is based on optUnito alone.
        optUnito.Checked = Not optUnito.Checked
        optSeparato.Checked = Not optUnito.Checked

        SafeSpeak(If(optUnito.Checked, Localization.T("Say_ModeMerged"), Localization.T("Say_ModeSeparate")))
    End Sub

    ' Cycle Audio Format
    Private Sub CycleFormat()
        If IfRecordingBlockChange() Then
            SafeSpeak(Localization.T("Say_FormatChangeBlocked"))
            Return
        End If

        ' With an empty list there is nothing to cycle, so the method returns without speaking.
        If cboFormato.Items.Count = 0 Then Return

        ' With no selection (-1), the cycle starts as if index 0 were selected, so the first press
        ' selects index 1. It wraps round: with 3 items, index 2 goes to 0.
        Dim idx As Integer = Math.Max(0, cboFormato.SelectedIndex)
        Dim nextIdx As Integer = (idx + 1) Mod cboFormato.Items.Count
        cboFormato.SelectedIndex = nextIdx
    End Sub

    ' Reload Devices
    Private Sub ReloadDevices()
        ' Unlike the other blocked actions, this returns without any announcement.
        If IfRecordingBlockChange() Then
            Return
        End If

        BtnRicarica_Click(btnRicarica, EventArgs.Empty)
        SafeSpeak(Localization.T("Say_DevicesReloaded"))
    End Sub

    ' Add Marker (if feature exists)
    Private Sub AddMarker()
        ' This would add a marker if the recording supports it
        SafeSpeak(Localization.T("Say_Markers"))
    End Sub

    ' Opens the file browser for the background audio,
    ' with accessibility announcements for cancel / success / error.
    Private Sub OpenBackgroundFileDialog()
        Try
            Using ofd As New OpenFileDialog()
                ofd.Title = Localization.T("Msg_SelectBgFileTitle")
                ofd.Filter = Localization.T("Filter_BgAudio")
                ofd.CheckFileExists = True

                If ofd.ShowDialog(Me) = DialogResult.OK Then
                    ' The path is saved before the preview restarts, because StartMonitor is given
                    ' My.Settings.BgFilePath.
                    My.Settings.BgFilePath = ofd.FileName
                    My.Settings.Save()
                    SafeSpeak(Localization.T("Say_BgSelected"))

                    ' Restart preview so the new background is active immediately
                    If rtMon IsNot Nothing AndAlso rtMon.IsActive Then
                        Try
                            ' Device availability is read before the old monitor is stopped.
                            ' Without both devices, the preview stays stopped.
                            Dim hasMic = cboMic.SelectedItem IsNot Nothing
                            Dim hasOut = cboOut.SelectedItem IsNot Nothing
                            rtMon.StopMonitor()
                            If hasMic AndAlso hasOut Then
                                Dim selMic = DirectCast(cboMic.SelectedItem, DeviceItem).Device
                                Dim selOut = GetMonitorOutputDeviceOrFallback()
                                ' The old monitor is replaced by a new instance, so gains and mute
                                ' states are applied again so that it matches the UI.
                                rtMon = New RealTimeMonitor()
                                rtMon.StartMonitor(selMic, selOut, My.Settings.BgFilePath, My.Settings.PreviewLatencyMs, multiMicConfig)
                                RefreshRealTimeMonitorGains()
                                ' Re-apply mute states for the live monitor after re-creating the monitor
                                Try
                                    rtMon.SetMicMute(chkMuteMic.Checked)
                                    rtMon.SetLoopMute(chkMuteLoop.Checked)
                                    rtMon.SetBgMute(chkMuteBg.Checked)
                                Catch
                                End Try
                                SafeSpeak(Localization.T("Say_PreviewRestarted"))
                            Else
                                SafeSpeak(Localization.T("Say_PreviewStopped"))
                                SafeSpeak(Localization.T("Say_SelectMicOutToRestartPreview"))
                            End If
                        Catch
                            SafeSpeak(Localization.T("Say_ErrPreviewRestart"))
                        End Try
                    End If
                Else
                    SafeSpeak(Localization.T("Say_OperationCanceled"))
                End If
            End Using
        Catch ex As Exception
            ' Any failure, including one from the dialog itself, is announced as a cancel and then
            ' shown with the error text.
            SafeSpeak(Localization.T("Say_OperationCanceled"))
            MessageBox.Show(Me,
                            Localization.T("Msg_ErrOpenBgFile", ex.Message),
                            Localization.T("App_Title"),
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
        End Try
    End Sub

    ' Open Destination Folder
    Private Sub OpenDestinationFolder()
        Try
            ' The path is trimmed and must exist before Explorer is started. An empty or missing
            ' folder gets both a spoken and a visual warning.
            Dim dest = txtCartella.Text.Trim()
            If String.IsNullOrEmpty(dest) OrElse Not Directory.Exists(dest) Then
                SafeSpeak(Localization.T("Msg_InvalidFolder"))
                MessageBox.Show(Me, Localization.T("Msg_InvalidFolder"),
                                Localization.T("App_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            Process.Start("explorer.exe", dest)
            SafeSpeak(Localization.T("Say_FolderOpened"))
        Catch ex As Exception
            SafeSpeak(Localization.T("Msg_ErrOpenFolder", ex.Message))
            MessageBox.Show(Me, Localization.T("Msg_ErrOpenFolder", ex.Message),
                            Localization.T("App_Title"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' Show Status Report
    Private Sub ShowStatusReport()
        ' Generate a spoken status string
        SafeSpeak(GetCurrentStatusMessage())
    End Sub

    ' Shows the levels sent by the engine or the monitor; each call may carry one of the two.
    Private Sub ShowLevels(micDb As Single?, loopDb As Single?)
        If micDb.HasValue Then lblMicLevel.Text = String.Format(Localization.T("Lbl_LevelFmt"), Localization.T("Lbl_MicLevel"), micDb.Value)
        If loopDb.HasValue Then lblLoopLevel.Text = String.Format(Localization.T("Lbl_LevelFmt"), Localization.T("Lbl_LoopLevel"), loopDb.Value)
    End Sub

    ' Announce Mic Level (supports both recording/monitor and temporary capture)
    Private Sub AnnounceMicLevel()
        Dim level As String = Nothing

        ' If recording is active or monitor preview is enabled, use the UI-bound meter value.
        If isRecordingUI OrElse (rtMon IsNot Nothing AndAlso rtMon.IsActive) Then
            If lblMicLevel IsNot Nothing AndAlso Not String.IsNullOrEmpty(lblMicLevel.Text) Then
                level = lblMicLevel.Text
            End If
        Else
            ' Otherwise create a short-lived microphone capture and measure the level.
            level = GetTemporaryMicLevel()
        End If

        If Not String.IsNullOrEmpty(level) Then
            SafeSpeak(level)
        Else
            SafeSpeak(Localization.T("Say_MicLevelNotAvailable"))
        End If
    End Sub

    ''' <summary>
    ''' Gets the microphone level via temporary capture when recording/monitoring is not active.
    ''' Creates a quick capture session to measure the input level.
    ''' </summary>
    ''' <returns>Formatted level string or null if unable to measure</returns>
    Private Function GetTemporaryMicLevel() As String
        Try
            Dim selMicDev As MMDevice = Nothing
            If cboMic.SelectedItem IsNot Nothing Then
                selMicDev = DirectCast(cboMic.SelectedItem, DeviceItem).Device
            Else
                Return Nothing  ' No device selected
            End If

            Dim tempCapture As WasapiCapture = Nothing
            Dim tempBuffer As BufferedWaveProvider = Nothing
            Dim levelDb As Single = -90.0F
            Dim hadData As Boolean = False

            Try
                ' Create temporary capture for level measurement
                tempCapture = New WasapiCapture(selMicDev, False, 20)
                ' The buffer holds 500 ms, which is more than the 300 ms sample. Any overflow
                ' drops data instead of throwing.
                tempBuffer = New BufferedWaveProvider(tempCapture.WaveFormat) With {
                    .DiscardOnBufferOverflow = True,
                    .BufferDuration = TimeSpan.FromMilliseconds(500)
                }

                AddHandler tempCapture.DataAvailable, Sub(s, args)
                                                          tempBuffer.AddSamples(args.Buffer, 0, args.BytesRecorded)
                                                          hadData = True
                                                      End Sub

                tempCapture.StartRecording()
                ' This blocks the calling thread for 300 ms while the capture thread fills the
                ' buffer. hadData is set from that capture thread.
                Thread.Sleep(300)  ' Sample for 300ms

                If hadData AndAlso tempBuffer.BufferedBytes > 0 Then
                    ' Extract level similar to RealTimeMonitor
                    levelDb = CalculateBufferLevel(tempBuffer)
                End If

                ' Recording is stopped before disposal. The Finally still disposes the capture if
                ' any earlier step throws.
                tempCapture.StopRecording()
            Finally
                Try
                    tempCapture?.Dispose()
                Catch
                End Try
            End Try

            ' Format the result like the normal monitor
            If levelDb > -90.0F Then
                Dim channel As String = Localization.T("Lbl_MicLevel")
                Return String.Format(Localization.T("Lbl_LevelFmt"), channel, levelDb)
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Logger.Error($"Errore cattura temporanea microfono: {ex.Message}", "TempCapture")
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Calculates audio level from buffered data (simplified version for temporary capture)
    ''' </summary>
    Private Function CalculateBufferLevel(buffer As BufferedWaveProvider) As Single
        Try
            ' Read available samples
            Dim bytesToRead As Integer = Math.Min(buffer.BufferedBytes, 8192)
            If bytesToRead < 4 Then Return -90.0F

            Dim data(bytesToRead - 1) As Byte
            Dim bytesRead = buffer.Read(data, 0, bytesToRead)
            If bytesRead < 4 Then Return -90.0F

            Dim format = buffer.WaveFormat
            Dim sumOfSquares As Double = 0
            Dim sampleCount As Integer = 0

            ' Calculate RMS for different bit depths (simplified from RealTimeMonitor)
            If format.Encoding = WaveFormatEncoding.IeeeFloat Then
                For i = 0 To bytesRead - 4 Step 4
                    Dim sample = BitConverter.ToSingle(data, i)
                    sumOfSquares += sample * sample
                    sampleCount += 1
                Next
            ElseIf format.BitsPerSample = 16 Then
                For i = 0 To bytesRead - 2 Step 2
                    Dim sample16 = BitConverter.ToInt16(data, i) / 32767.0
                    sumOfSquares += sample16 * sample16
                    sampleCount += 1
                Next
            ElseIf format.BitsPerSample = 24 Then
                For i = 0 To bytesRead - 3 Step 3
                    Dim b0 As Integer = data(i)
                    Dim b1 As Integer = data(i + 1)
                    Dim int24 As Integer = (CInt(data(i + 2)) << 16) Or (b1 << 8) Or b0
                    ' Sign-extends the 24-bit little-endian value: anything at or above 2^23 is
                    ' negative. For example, bytes FF FF FF give 16777215, which becomes -1, and
                    ' 00 00 80 gives 8388608, which becomes -8388608 and so -1.0.
                    If int24 >= 8388608 Then int24 -= 16777216
                    Dim sample As Single = int24 / 8388608.0F
                    sumOfSquares += sample * sample
                    sampleCount += 1
                Next
            End If

            ' Encodings other than float, 16-bit and 24-bit leave sampleCount at 0, so they read
            ' as -90 (no level).
            If sampleCount = 0 Then Return -90.0F

            Dim rms As Double = Math.Sqrt(sumOfSquares / sampleCount)
            ' An RMS below 1e-5 would be under -100 dB, so it is reported as the -90 floor
            ' instead.
            If rms < 0.00001 Then Return -90.0F

            ' Converts RMS to dBFS and clamps it to [-90, 0]. For example, an RMS of 0.5 gives
            ' about -6.02 dB, and an RMS of 0.1 gives -20 dB.
            Dim db As Single = CSng(20 * Math.Log10(rms))
            Return Math.Max(-90.0F, Math.Min(0.0F, db))

        Catch
            Return -90.0F
        End Try
    End Function


    Private Function GetCurrentStatusMessage() As String
        ' Use engine / UI state to create a robust current status message
        If engine IsNot Nothing AndAlso engine.IsRecording Then
            If engine.IsPaused Then
                Return Localization.T("Status_Recording_Paused",
                    FormatElapsedTime(GetPausedDuration()),
                    FormatElapsedTime(GetTotalRecordingDuration()))
            Else
                Return Localization.T("Status_Recording_Active",
                    FormatElapsedTime(GetRecordingDuration()))
            End If
        End If

        ' Check if test engine is capturing
        If engine IsNot Nothing AndAlso engine.IsTestCapturing Then
            Return Localization.T("Status_TestRecording",
                FormatElapsedTime(GetTestDuration()))
        End If

        ' Check if test playback is in progress (manual playback or monitor during test)
        If Me.isTestUI AndAlso testPlaybackOut IsNot Nothing Then
            Return Localization.T("Status_TestPlayback")
        End If

        ' Check if RealTimeMonitor is active (preview)
        If rtMon IsNot Nothing AndAlso rtMon.IsActive Then
            Return Localization.T("Status_PreviewActive")
        End If

        Dim baseStatus = Localization.T("Status_Ready")

        ' Add schedule information when idle
        Dim scheduleInfo = GetScheduleStatusInfo()
        If Not String.IsNullOrEmpty(scheduleInfo) Then
            Return baseStatus & ". " & scheduleInfo
        End If

        Return baseStatus
    End Function

    ''' <summary>
    ''' Generates status information about active schedules
    ''' </summary>
    Private Function GetScheduleStatusInfo() As String
        ' Every no-schedule case returns a text, not an empty string. This means the idle status
        ' normally carries a schedule part.
        If schedules Is Nothing OrElse schedules.Count = 0 Then
            Return Localization.T("Status_NoActiveSchedules")
        End If

        ' Get enabled schedules only
        Dim enabledSchedules As New List(Of ScheduleItem)
        For Each schedule In schedules
            If schedule.IsEnabled Then
                ' For non-recurring schedules, only include if not yet executed
                If schedule.IsRecurring OrElse Not schedule.HasBeenExecuted Then
                    enabledSchedules.Add(schedule)
                End If
            End If
        Next

        If enabledSchedules.Count = 0 Then
            Return Localization.T("Status_NoActiveSchedules")
        End If

        ' Find next execution
        Dim now = DateTime.Now
        Dim nextSchedule As ScheduleItem = Nothing
        Dim nextExecution As DateTime? = Nothing
        Dim activeCount = 0

        For Each schedule In enabledSchedules
            ' Schedules with no next run are left out of the active count entirely.
            Dim scheduleNext = schedule.GetNextExecution(now)
            If scheduleNext.HasValue Then
                ' This key identifies one specific run: the name plus the run time to the second.
                ' Skipped entries must be added with exactly this format, or they will not match.
                Dim scheduleKey = $"{schedule.Name}_{scheduleNext.Value:yyyyMMddHHmmss}"

                ' Skip if this specific execution was already skipped this session
                If skippedSchedulesThisSession.Contains(scheduleKey) Then
                    Continue For
                End If

                activeCount += 1

                ' Check if this is the next execution
                If Not nextExecution.HasValue OrElse scheduleNext.Value < nextExecution.Value Then
                    nextSchedule = schedule
                    nextExecution = scheduleNext
                End If
            End If
        Next

        ' Build status info
        If activeCount = 0 Then
            Return Localization.T("Status_NoActiveSchedules")
        End If

        Dim parts As New List(Of String)

        ' Active schedules count
        If activeCount = 1 Then
            parts.Add(Localization.T("Status_OneActiveSchedule"))
        Else
            parts.Add(Localization.T("Status_MultipleActiveSchedules", activeCount))
        End If

        ' Next execution info
        If nextSchedule IsNot Nothing AndAlso nextExecution.HasValue Then
            Dim timeDiff = nextExecution.Value - now
            Dim timeStr = ""

            If timeDiff.TotalMinutes < 60 Then
                ' CInt rounds to the nearest minute, and Max keeps the value at least 1. This
                ' means runs under 30 s away, or already past due, are announced as 1 minute. For
                ' example, 59.6 min is announced as 60 minutes.
                timeStr = Localization.T("Status_Schedule_Minutes", Math.Max(1, CInt(timeDiff.TotalMinutes)))
            ElseIf timeDiff.TotalHours < 24 Then
                timeStr = Localization.T("Status_Schedule_Hours", CInt(timeDiff.TotalHours))
            Else
                timeStr = Localization.T("Status_Schedule_Days", CInt(timeDiff.TotalDays))
            End If

            If nextSchedule.IsRecurring Then
                parts.Add(Localization.T("Status_NextRecurringSchedule", nextSchedule.Name, timeStr))
            Else
                parts.Add(Localization.T("Status_NextSingleSchedule", nextSchedule.Name, timeStr))
            End If
        End If

        Return String.Join(", ", parts) & "."
    End Function

    ' Timing variables

#Region "Timing Methods"

    ''' <summary>
    ''' Gets current active recording duration (excluding pauses)
    ''' </summary>
    Private Function GetRecordingDuration() As TimeSpan
        ' An unset DateTime equals DateTime.MinValue, which is used here as "not started". Every
        ' timer field relies on this value being restored when its phase ends.
        If recordingStartTime = Nothing Then Return TimeSpan.Zero

        Dim totalElapsed = DateTime.Now - recordingStartTime
        Dim pausedTime = totalPausedTime

        ' pauseStartTime must be set back to Nothing on resume. Otherwise every later call still
        ' counts the time since that pause as paused.
        If pauseStartTime <> Nothing Then
            ' Currently paused, add current pause duration
            pausedTime += (DateTime.Now - pauseStartTime)
        End If

        ' For example, if the recording started 10 min ago, earlier pauses total 2 min, and a
        ' pause began 1 min ago, the active duration is 7 min.
        Return totalElapsed - pausedTime
    End Function

    ''' <summary>
    ''' Gets total recording time including pauses
    ''' </summary>
    Private Function GetTotalRecordingDuration() As TimeSpan
        If recordingStartTime = Nothing Then Return TimeSpan.Zero
        Return DateTime.Now - recordingStartTime
    End Function

    ''' <summary>
    ''' Gets current pause duration (if paused)
    ''' </summary>
    Private Function GetPausedDuration() As TimeSpan
        If pauseStartTime = Nothing Then Return TimeSpan.Zero
        Return DateTime.Now - pauseStartTime
    End Function

    ''' <summary>
    ''' Gets test recording duration
    ''' </summary>
    Private Function GetTestDuration() As TimeSpan
        If testStartTime = Nothing Then Return TimeSpan.Zero
        Return DateTime.Now - testStartTime
    End Function

    ''' <summary>
    ''' Formats elapsed time for announcements and display
    ''' </summary>
    Private Function FormatElapsedTime(duration As TimeSpan) As String
        ' Fractions are truncated and negative spans clamp to 0. For example, 3725.9 s gives 1 h,
        ' 2 min, 5 s.
        Dim totalSeconds As Integer = CInt(Math.Truncate(duration.TotalSeconds))
        If totalSeconds < 0 Then totalSeconds = 0

        Dim hours As Integer = totalSeconds \ 3600
        Dim minutes As Integer = (totalSeconds Mod 3600) \ 60
        Dim seconds As Integer = totalSeconds Mod 60

        If hours > 0 Then
            Return Localization.T("Duration_HoursMinutesSeconds", hours, minutes, seconds)
        ElseIf minutes > 0 Then
            Return Localization.T("Duration_MinutesSeconds", minutes, seconds)
        Else
            Return Localization.T("Duration_OnlySeconds", seconds)
        End If
    End Function

#End Region

    ' Toggle Mute Announcements (disable screen reader voice announcements)
    Private Sub ToggleMuteAnnouncements()
        ' Toggle voice announcements (SafeSpeak will also ensure not to speak when muted)
        Try
            If My.Settings.UseSR Then
                ' Announce that we are turning voice off BEFORE changing the setting
                SafeSpeak(Localization.T("Say_VoiceOff"))
                My.Settings.UseSR = False
                My.Settings.Save()
            Else
                ' The order matters here because SafeSpeak does not speak when UseSR is off.
                ' "Voice off" is spoken before disabling, and "voice on" only after enabling.
                My.Settings.UseSR = True
                My.Settings.Save()
                SafeSpeak(Localization.T("Say_VoiceOn"))
            End If
        Catch
        End Try
    End Sub

    ' Repeat Last Announcement
    Private Sub RepeatLastAnnouncement()
        If String.IsNullOrEmpty(lastAnnounce) Then
            SafeSpeak(Localization.T("Say_NoAnnounceToRepeat"))
            Return
        End If
        SafeSpeak(lastAnnounce)
    End Sub

    ' Mapping tra azioni globali e ID hotkey
    Private Function GetHotkeyIdForAction(actionId As String) As Integer
        ' These IDs must be unique and must match the IDs used at registration. 0 means the action
        ' has no hotkey. 1022 and 1023 are taken by HK_SHOW_APP and HK_GLOBAL_TEST, which sit
        ' between the literal values.
        Select Case actionId
            Case "GlobalStart" : Return HK_START
            Case "GlobalStop" : Return HK_STOP
            Case "GlobalPause" : Return HK_PAUSE
            Case "GlobalPreview" : Return HK_PREVIEW
            Case "GlobalStatusReport" : Return 1005
            Case "GlobalBackgroundFile" : Return 1006
            Case "GlobalMuteMic" : Return 1007
            Case "GlobalMuteLoop" : Return 1008
            Case "GlobalMuteBg" : Return 1009
            Case "GlobalOpenSettings" : Return 1010
            Case "GlobalOpenChannelStrip" : Return 1011
            Case "GlobalOpenMenu" : Return 1012
            Case "GlobalOpenDestination" : Return 1013
            Case "GlobalReloadDevices" : Return 1014
            Case "GlobalToggleSaveMode" : Return 1015
            Case "GlobalCycleFormat" : Return 1016
            Case "GlobalToggleAnnouncements" : Return 1017
            Case "GlobalRepeatAnnouncement" : Return 1018
            Case "GlobalShowHelp" : Return 1019
            Case "GlobalExitApp" : Return 1020
            Case "GlobalExitAppAlt" : Return 1021
            Case "GlobalShowApp" : Return HK_SHOW_APP
            Case "GlobalTestRecording" : Return HK_GLOBAL_TEST
            Case "GlobalAnnounceMicLevel" : Return 1024
            Case Else : Return 0
        End Select
    End Function

End Class
