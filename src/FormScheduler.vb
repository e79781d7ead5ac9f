' A Windows Forms dialog for viewing and changing a list of scheduled entries, either one-time or
' weekly, that the caller passes in and the form edits directly. One form holds two views: a list
' of entries with New/Edit/Delete/Toggle buttons, and an edit panel laid over it. ShowEditView
' records in isEditing and editingIndex which entry is being edited. BtnSave_Click reads them to
' check the input with ValidateForm, reject time overlaps through HasTimeConflict, and then either
' update that entry in place or append a new one before RefreshList rebuilds the view. The form
' subscribes to the language-change event when built and unsubscribes on close. Left/Right keys in
' the date pickers also trigger a delayed spoken name of the day, month or year part.
Partial Public Class FormScheduler
    Implements ILanguageAware

    ''' <summary>
    ''' Held by reference, so adds, deletes and edits made here change the caller's own list object.
    ''' </summary>
    Private schedules As List(Of ScheduleItem)
    ''' <summary>
    ''' True while the panel edits an existing entry. ShowListView does not reset it, so it still
    ''' holds the last mode after saving or cancelling.
    ''' </summary>
    Private isEditing As Boolean = False
    ''' <summary>
    ''' Position in schedules of the entry being edited, or -1 for a new one. ValidateForm and
    ''' BtnSave_Click skip this position when checking names and overlaps.
    ''' </summary>
    Private editingIndex As Integer = -1

    Public Sub New(existingSchedules As List(Of ScheduleItem))
        InitializeComponent()
        ' The combos and day list are filled before the list view is built, and the language
        ' subscription comes last. OnFormClosed removes that subscription.
        schedules = existingSchedules

        PopulateTimeComboBoxes()
        PopulateDaysList()

        RefreshList()
        ShowListView()

        AddHandler LanguageManager.LanguageChanged, AddressOf HandleLanguageChanged

    End Sub

    ''' <summary>
    ''' Up moves to the next higher value and Down to the lower one, wrapping at the ends. For
    ''' hours, Up on 23 gives 00 and Down on 00 gives 23. The key is suppressed so the combo does
    ''' not also apply its own arrow handling.
    ''' </summary>
    Private Sub CorrectTimeComboKeyDown(sender As Object, e As KeyEventArgs)
        Dim cb = DirectCast(sender, ComboBox)
        If e.KeyCode = Keys.Up Then
            If cb.SelectedIndex < cb.Items.Count - 1 Then cb.SelectedIndex += 1 Else cb.SelectedIndex = 0
            e.Handled = True : e.SuppressKeyPress = True
        ElseIf e.KeyCode = Keys.Down Then
            If cb.SelectedIndex > 0 Then cb.SelectedIndex -= 1 Else cb.SelectedIndex = cb.Items.Count - 1
            e.Handled = True : e.SuppressKeyPress = True
        End If
    End Sub

    ''' <summary>
    ''' List-view controls take 0–6 and edit-panel controls 10–23, so tabbing never mixes the two
    ''' groups.
    ''' </summary>
    Private Sub SetTabOrder()
        lblSchedulesList.TabIndex = 0
        lvSchedules.TabIndex = 1
        btnNew.TabIndex = 2
        btnEdit.TabIndex = 3
        btnDelete.TabIndex = 4
        btnToggle.TabIndex = 5
        btnClose.TabIndex = 6

        lblEditTitle.TabIndex = 10
        txtName.TabIndex = 11
        dtpStartDate.TabIndex = 12
        cboHour.TabIndex = 13
        cboMinute.TabIndex = 14
        cboSecond.TabIndex = 15
        numDuration.TabIndex = 16
        optSingle.TabIndex = 17
        optRecurring.TabIndex = 18
        clbDays.TabIndex = 19
        chkHasEndDate.TabIndex = 20
        dtpEndDate.TabIndex = 21
        btnSave.TabIndex = 22
        btnCancel.TabIndex = 23

    End Sub

    Private Sub UpdateListHeaders()
        ' Relabels only when at least six columns exist. The column positions must match the order
        ' of sub-items added in RefreshList.
        If lvSchedules.Columns.Count >= 6 Then
            lvSchedules.Columns(0).Text = Localization.T("Scheduler_Col_Name")
            lvSchedules.Columns(1).Text = Localization.T("Scheduler_Col_TypeDate")
            lvSchedules.Columns(2).Text = Localization.T("Scheduler_Col_Time")
            lvSchedules.Columns(3).Text = Localization.T("Scheduler_Col_Duration")
            lvSchedules.Columns(4).Text = Localization.T("Scheduler_Col_Status")
            lvSchedules.Columns(5).Text = Localization.T("Scheduler_Col_NextExecution")
        End If
    End Sub

    ''' <summary>
    ''' Each combo's item index equals its numeric value (item 7 is "07"). Save, validation and
    ''' loading rely on this by using SelectedIndex directly as hour, minute or second. The
    ''' preselection is the current clock time.
    ''' </summary>
    Private Sub PopulateTimeComboBoxes()
        Dim now As DateTime = DateTime.Now

        cboHour.Items.Clear()
        For h As Integer = 0 To 23
            cboHour.Items.Add(h.ToString("00"))
        Next
        cboHour.SelectedIndex = now.Hour

        cboMinute.Items.Clear()
        For m As Integer = 0 To 59
            cboMinute.Items.Add(m.ToString("00"))
        Next
        cboMinute.SelectedIndex = now.Minute

        cboSecond.Items.Clear()
        For s As Integer = 0 To 59
            cboSecond.Items.Add(s.ToString("00"))
        Next
        cboSecond.SelectedIndex = now.Second
    End Sub


    ''' <summary>
    ''' The Monday-first order here must match the position-to-day mapping in GetSelectedDays and
    ''' SetSelectedDays.
    ''' </summary>
    Private Sub PopulateDaysList()
        clbDays.Items.Clear()
        clbDays.Items.Add(Localization.T("Day_Monday"), False)
        clbDays.Items.Add(Localization.T("Day_Tuesday"), False)
        clbDays.Items.Add(Localization.T("Day_Wednesday"), False)
        clbDays.Items.Add(Localization.T("Day_Thursday"), False)
        clbDays.Items.Add(Localization.T("Day_Friday"), False)
        clbDays.Items.Add(Localization.T("Day_Saturday"), False)
        clbDays.Items.Add(Localization.T("Day_Sunday"), False)
    End Sub

    Private Sub ShowListView()
        pnlEdit.Visible = False
        lvSchedules.Focus()
        UpdateButtonStates()
    End Sub

    ''' <summary>
    ''' An edit request with an out-of-range index falls back to the blank new-entry form.
    ''' </summary>
    Private Sub ShowEditView(editMode As Boolean, Optional index As Integer = -1)
        isEditing = editMode
        editingIndex = index

        If editMode AndAlso index >= 0 AndAlso index < schedules.Count Then
            lblEditTitle.Text = Localization.T("Scheduler_Lbl_EditTitle")
            LoadScheduleIntoForm(schedules(index))
        Else
            lblEditTitle.Text = Localization.T("Scheduler_Lbl_NewTitle")
            ClearForm()
        End If

        ' The edit panel is sized to the whole form, so showing it on top covers the list.
        pnlEdit.Visible = True
        pnlEdit.BringToFront()
        txtName.Focus()
    End Sub

    Private Sub LvSchedules_SelectedIndexChanged(sender As Object, e As EventArgs)
        UpdateButtonStates()
    End Sub

    Private Sub LvSchedules_DoubleClick(sender As Object, e As EventArgs)
        If lvSchedules.SelectedItems.Count = 1 Then
            BtnEdit_Click(btnEdit, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Edit, Delete and Toggle need exactly one selected row; a multiple selection disables them
    ''' too.
    ''' </summary>
    Private Sub UpdateButtonStates()
        Dim hasSelection As Boolean = lvSchedules.SelectedItems.Count = 1
        btnEdit.Enabled = hasSelection
        btnDelete.Enabled = hasSelection
        btnToggle.Enabled = hasSelection
    End Sub

    ''' <summary>
    ''' Reads SelectedItems(0), so callers must first check that one row is selected. The list view
    ''' is filtered and sorted, so the row position cannot be used. Instead the tagged entry is
    ''' looked up in schedules, and -1 is returned if the tag holds no ScheduleItem.
    ''' </summary>
    Private Function GetSelectedScheduleIndex() As Integer
        Dim selected = TryCast(lvSchedules.SelectedItems(0).Tag, ScheduleItem)
        If selected Is Nothing Then Return -1
        Return schedules.IndexOf(selected)
    End Function

    Private Sub BtnNew_Click(sender As Object, e As EventArgs)
        ShowEditView(False, -1)
    End Sub

    Private Sub BtnEdit_Click(sender As Object, e As EventArgs)
        If lvSchedules.SelectedItems.Count = 1 Then
            Dim index As Integer = GetSelectedScheduleIndex()
            ShowEditView(True, index)
        End If
    End Sub

    Private Sub BtnDelete_Click(sender As Object, e As EventArgs)
        If lvSchedules.SelectedItems.Count = 1 Then
            Dim index As Integer = GetSelectedScheduleIndex()
            If index < 0 Then Exit Sub
            Dim itemName As String = schedules(index).Name
            Dim response = MessageBox.Show(Me, Localization.T("Scheduler_Msg_ConfirmDelete", itemName),
                                           Localization.T("Scheduler_Msg_ConfirmTitle"),
                                           MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If response = DialogResult.Yes Then
                ' RemoveAt shifts later entries down one place. The view is rebuilt at once, so no
                ' row still points at a stale position.
                schedules.RemoveAt(index)
                RefreshList()
                MessageBox.Show(Me, Localization.T("Scheduler_Msg_Deleted"), Localization.T("Scheduler_Msg_Success"),
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End If
    End Sub

    Private Sub BtnToggle_Click(sender As Object, e As EventArgs)
        If lvSchedules.SelectedItems.Count = 1 Then
            Dim index As Integer = GetSelectedScheduleIndex()
            If index < 0 Then Exit Sub
            ' The index stays valid after RefreshList, because RefreshList sorts a separate copy
            ' and never reorders schedules itself.
            schedules(index).IsEnabled = Not schedules(index).IsEnabled
            RefreshList()

            Dim statusText = If(schedules(index).IsEnabled,
                                Localization.T("Scheduler_Status_Enabled"),
                                Localization.T("Scheduler_Status_Disabled"))
            MessageBox.Show(Me, Localization.T("Scheduler_Msg_StatusChanged", schedules(index).Name, statusText),
                            Localization.T("Scheduler_Msg_Success"), MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As EventArgs)
        Me.Close()

    End Sub

    Private Sub OptType_CheckedChanged(sender As Object, e As EventArgs)
        grpRecurrence.Visible = optRecurring.Checked
    End Sub

    Private Sub ChkHasEndDate_CheckedChanged(sender As Object, e As EventArgs)
        dtpEndDate.Enabled = chkHasEndDate.Checked
    End Sub

    Private Sub BtnSave_Click(sender As Object, e As EventArgs)
        If Not ValidateForm() Then Exit Sub

        ' Date from the picker plus the combo indices as hour, minute and second. For example, 14,
        ' 5 and 30 give 14:05:30 on the chosen day.
        Dim startTime As New DateTime(dtpStartDate.Value.Year, dtpStartDate.Value.Month, dtpStartDate.Value.Day, cboHour.SelectedIndex, cboMinute.SelectedIndex, cboSecond.SelectedIndex)
        Dim endTime = startTime.AddMinutes(Convert.ToInt32(numDuration.Value))
        Dim scheduleName As String = txtName.Text.Trim()
        Dim isRecurring As Boolean = optRecurring.Checked

        Dim conflictingSchedule As ScheduleItem = Nothing
        ' The first enabled overlapping entry wins. The loop skips the entry being edited,
        ' disabled entries, and one-time entries that have already run, since those can no longer
        ' clash.
        For i As Integer = 0 To schedules.Count - 1

            If isEditing AndAlso i = editingIndex Then
                Continue For
            End If
            Dim existing = schedules(i)

            If Not existing.IsEnabled Then
                Continue For
            End If

            If Not existing.IsRecurring AndAlso existing.HasBeenExecuted Then
                Continue For
            End If

            If HasTimeConflict(startTime, endTime, existing, isRecurring) Then
                conflictingSchedule = existing
                Exit For
            End If
        Next

        If conflictingSchedule IsNot Nothing Then
            ' The message shows the conflicting entry's end only as a time of day, computed as its
            ' start plus its duration.
            Dim conflictEndTime As DateTime = conflictingSchedule.StartTime.AddMinutes(conflictingSchedule.DurationMinutes)
            Dim errorMessage As String = Localization.T("Scheduler_Msg_TimeConflict",
                                                            scheduleName,
                                                            conflictingSchedule.Name,
                                                            conflictingSchedule.StartTime.ToString("dd/MM/yyyy HH:mm"),
                                                            conflictEndTime.ToString("HH:mm"))

            MessageBox.Show(Me, errorMessage,
                                Localization.T("Scheduler_Msg_Error"),
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)

            dtpStartDate.Focus()
            Exit Sub
        End If

        Dim scheduleItem As ScheduleItem
        ' Editing changes the existing object, so the list-view tag and any other holder of that
        ' reference see the new values. Otherwise a new entry goes to the end of the list.
        If isEditing AndAlso editingIndex >= 0 AndAlso editingIndex < schedules.Count Then
            scheduleItem = schedules(editingIndex)
        Else
            scheduleItem = New ScheduleItem()
            schedules.Add(scheduleItem)
        End If

        scheduleItem.Name = scheduleName
        scheduleItem.StartTime = startTime
        scheduleItem.DurationMinutes = Convert.ToInt32(numDuration.Value)
        ' Saving always enables the entry, including one that was disabled before editing.
        scheduleItem.IsEnabled = True
        scheduleItem.IsRecurring = isRecurring

        If isRecurring Then
            scheduleItem.RecurrenceDays = GetSelectedDays()
            If chkHasEndDate.Checked Then
                scheduleItem.EndDate = dtpEndDate.Value.Date
            Else
                scheduleItem.EndDate = Nothing
            End If
        Else
            ' One-time entries keep no recurrence days or end date, so later conflict checks and
            ' display code treat them purely by StartTime.
            scheduleItem.RecurrenceDays.Clear()
            scheduleItem.EndDate = Nothing
        End If

        RefreshList()
        ShowListView()

        Dim message As String
        ' Still holds the mode chosen in ShowEditView, because ShowListView left it unchanged.
        If isEditing Then
            message = Localization.T("Scheduler_Msg_Updated", scheduleItem.Name)
        Else
            If scheduleItem.IsRecurring Then
                message = Localization.T("Scheduler_Msg_RecurrenceAdded", scheduleItem.Name)
            Else
                message = Localization.T("Scheduler_Msg_Added", scheduleItem.Name, scheduleItem.StartTime.ToString("dd/MM/yyyy HH:mm:ss"))
            End If
        End If

        MessageBox.Show(Me, message, Localization.T("Scheduler_Msg_Success"), MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs)
        ShowListView()
    End Sub

    ''' <summary>
    ''' Returns True when the new time range overlaps the existing entry, with four cases for
    ''' one-time or weekly on each side. One-time against one-time compares absolute ranges. Any
    ''' case involving a weekly entry first needs a shared weekday and then compares only times of
    ''' day. For a weekly new entry the days come from the checkboxes through GetSelectedDays, not
    ''' from a parameter.
    ''' </summary>
    Private Function HasTimeConflict(newStart As DateTime,
                                     newEnd As DateTime,
                                     existing As ScheduleItem,
                                     isNewRecurring As Boolean) As Boolean

        If Not isNewRecurring Then

            If Not existing.IsRecurring Then
                Dim existingEnd = existing.StartTime.AddMinutes(existing.DurationMinutes)
                ' Half-open ranges: an existing 10:00–11:00 and a new 11:00–11:30 do not clash,
                ' because 11:00 < 11:00 is false.
                Return (newStart < existingEnd AndAlso newEnd > existing.StartTime)

            Else
                ' Only the weekday of the one-time start is checked against the weekly days. The
                ' weekly entry's start date and end date play no part.
                Dim newDayOfWeek = newStart.DayOfWeek

                If Not existing.RecurrenceDays.Contains(newDayOfWeek) Then
                    Return False
                End If

                Dim existingStartTime = existing.StartTime.TimeOfDay
                Dim existingEndTime = existingStartTime.Add(TimeSpan.FromMinutes(existing.DurationMinutes))
                Dim newStartTime = newStart.TimeOfDay
                ' Times of day are TimeSpans and are not wrapped at midnight. 23:30 plus 60
                ' minutes gives 24:30, so a range running past midnight is never compared with
                ' early-morning times.
                Dim newEndTime = newStartTime.Add(newEnd - newStart)

                ' Example: a weekly Monday entry at 09:00 for 30 minutes and a one-time Monday
                ' entry at 09:15 for 60. Then 09:15 < 09:30 and 10:15 > 09:00, so they conflict.
                Return (newStartTime < existingEndTime AndAlso newEndTime > existingStartTime)
            End If

        Else

            Dim newRecurrenceDays As List(Of DayOfWeek) = GetSelectedDays()

            If Not existing.IsRecurring Then
                Dim existingDayOfWeek = existing.StartTime.DayOfWeek

                If Not newRecurrenceDays.Contains(existingDayOfWeek) Then
                    Return False
                End If

                Dim existingStartTime = existing.StartTime.TimeOfDay
                Dim existingEndTime = existingStartTime.Add(TimeSpan.FromMinutes(existing.DurationMinutes))
                Dim newStartTime = newStart.TimeOfDay
                Dim newEndTime = newStartTime.Add(newEnd - newStart)

                Return (newStartTime < existingEndTime AndAlso newEndTime > existingStartTime)

            Else
                ' The time-of-day ranges are the same on every shared day, so the first shared
                ' weekday settles the result. The loop only needs to find one day both entries
                ' use.
                For Each dayOfWeek In newRecurrenceDays
                    If existing.RecurrenceDays.Contains(dayOfWeek) Then
                        Dim existingStartTime = existing.StartTime.TimeOfDay
                        Dim existingEndTime = existingStartTime.Add(TimeSpan.FromMinutes(existing.DurationMinutes))
                        Dim newStartTime = newStart.TimeOfDay
                        Dim newEndTime = newStartTime.Add(newEnd - newStart)

                        If newStartTime < existingEndTime AndAlso newEndTime > existingStartTime Then
                            Return True
                        End If
                    End If
                Next
                Return False
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Checks run in order and stop at the first failure, which shows a warning and focuses the
    ''' faulty control. The order is: name, time, then type-specific rules, then duplicate names.
    ''' </summary>
    Private Function ValidateForm() As Boolean

        If String.IsNullOrWhiteSpace(txtName.Text) Then
            MessageBox.Show(Me, Localization.T("Scheduler_Msg_EnterName"), Localization.T("Scheduler_Msg_Error"),
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtName.Focus()
            Return False
        End If


        If cboHour.SelectedIndex = -1 OrElse cboMinute.SelectedIndex = -1 OrElse cboSecond.SelectedIndex = -1 Then
            MessageBox.Show(Me, Localization.T("Scheduler_Msg_SelectTime"), Localization.T("Scheduler_Msg_Error"),
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            cboHour.Focus()
            Return False
        End If

        Dim startTime As New DateTime(dtpStartDate.Value.Year, dtpStartDate.Value.Month, dtpStartDate.Value.Day,
                                  cboHour.SelectedIndex, cboMinute.SelectedIndex, cboSecond.SelectedIndex)

        If optRecurring.Checked Then
            If GetSelectedDays().Count = 0 Then
                MessageBox.Show(Me, Localization.T("Scheduler_Msg_SelectDays"), Localization.T("Scheduler_Msg_Error"),
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
                clbDays.Focus()
                Return False
            End If

            ' The end date must fall strictly after today, so choosing today itself is rejected.
            If chkHasEndDate.Checked AndAlso dtpEndDate.Value.Date <= Date.Today Then
                MessageBox.Show(Me, Localization.T("Scheduler_Msg_EndDateFuture"), Localization.T("Scheduler_Msg_Error"),
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
                dtpEndDate.Focus()
                Return False
            End If

        Else

            ' A one-time start must lie strictly in the future. Picking today at the current
            ' minute and second is rejected once that second begins.
            If startTime <= DateTime.Now Then
                MessageBox.Show(Me, Localization.T("Scheduler_Msg_FutureTime"), Localization.T("Scheduler_Msg_Error"),
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
                dtpStartDate.Focus()
                Return False
            End If
        End If

        ' Names are compared trimmed and case-insensitively. Disabled entries and one-time entries
        ' that have already run are ignored, so a new entry may reuse such a name. When adding,
        ' editingIndex is -1 and no position is skipped.
        For i As Integer = 0 To schedules.Count - 1
            If i = editingIndex Then Continue For

            Dim existing = schedules(i)
            If Not existing.IsEnabled Then Continue For


            If Not existing.IsRecurring AndAlso existing.HasBeenExecuted Then Continue For

            If String.Equals(existing.Name, txtName.Text.Trim(), StringComparison.OrdinalIgnoreCase) Then
                MessageBox.Show(Me, Localization.T("Scheduler_Msg_NameExists"), Localization.T("Scheduler_Msg_Error"),
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtName.Focus()
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Maps checkbox positions (Monday first) to DayOfWeek values. The enum numbers Sunday as 0, so
    ''' position and enum value differ. The result follows checkbox order, Monday to Sunday.
    ''' </summary>
    Private Function GetSelectedDays() As List(Of DayOfWeek)
        Dim selectedDays As New List(Of DayOfWeek)

        For i As Integer = 0 To clbDays.Items.Count - 1
            If clbDays.GetItemChecked(i) Then
                Select Case i
                    Case 0
                        selectedDays.Add(DayOfWeek.Monday)
                    Case 1
                        selectedDays.Add(DayOfWeek.Tuesday)
                    Case 2
                        selectedDays.Add(DayOfWeek.Wednesday)
                    Case 3
                        selectedDays.Add(DayOfWeek.Thursday)
                    Case 4
                        selectedDays.Add(DayOfWeek.Friday)
                    Case 5
                        selectedDays.Add(DayOfWeek.Saturday)
                    Case 6
                        selectedDays.Add(DayOfWeek.Sunday)
                End Select
            End If
        Next

        Return selectedDays
    End Function

    ''' <summary>
    ''' Inverse of GetSelectedDays. Each box is ticked exactly when its day is in the list, and
    ''' positions past 6 are skipped.
    ''' </summary>
    Private Sub SetSelectedDays(days As List(Of DayOfWeek))
        For i As Integer = 0 To clbDays.Items.Count - 1
            Dim dayOfWeek As DayOfWeek

            Select Case i
                Case 0
                    dayOfWeek = DayOfWeek.Monday
                Case 1
                    dayOfWeek = DayOfWeek.Tuesday
                Case 2
                    dayOfWeek = DayOfWeek.Wednesday
                Case 3
                    dayOfWeek = DayOfWeek.Thursday
                Case 4
                    dayOfWeek = DayOfWeek.Friday
                Case 5
                    dayOfWeek = DayOfWeek.Saturday
                Case 6
                    dayOfWeek = DayOfWeek.Sunday
                Case Else
                    Continue For
            End Select

            clbDays.SetItemChecked(i, days.Contains(dayOfWeek))
        Next
    End Sub

    ''' <summary>
    ''' Repopulating the combos resets the time to the current clock. Duration becomes 60 minutes,
    ''' and the end date, unused until its box is ticked, becomes 30 days ahead.
    ''' </summary>
    Private Sub ClearForm()
        txtName.Text = ""
        dtpStartDate.Value = Date.Today
        PopulateTimeComboBoxes()
        numDuration.Value = 60
        optSingle.Checked = True
        optRecurring.Checked = False
        chkHasEndDate.Checked = False
        dtpEndDate.Value = Date.Today.AddDays(30)

        For i As Integer = 0 To clbDays.Items.Count - 1
            clbDays.SetItemChecked(i, False)
        Next
    End Sub

    Private Sub LoadScheduleIntoForm(schedule As ScheduleItem)
        txtName.Text = schedule.Name
        dtpStartDate.Value = schedule.StartTime.Date
        ' Valid as indices because each combo's index equals its value.
        cboHour.SelectedIndex = schedule.StartTime.Hour
        cboMinute.SelectedIndex = schedule.StartTime.Minute
        cboSecond.SelectedIndex = schedule.StartTime.Second
        numDuration.Value = schedule.DurationMinutes

        optSingle.Checked = Not schedule.IsRecurring
        optRecurring.Checked = schedule.IsRecurring

        ' For one-time entries the day boxes and end-date controls keep whatever values they
        ' already had.
        If schedule.IsRecurring Then
            SetSelectedDays(schedule.RecurrenceDays)

            If schedule.EndDate.HasValue Then
                chkHasEndDate.Checked = True
                dtpEndDate.Value = schedule.EndDate.Value
            Else
                chkHasEndDate.Checked = False
            End If
        End If
    End Sub

    Private Sub RefreshList()
        lvSchedules.Items.Clear()

        Dim filteredSchedules As New List(Of ScheduleItem)

        ' Enabled and disabled entries are listed, so a disabled one can be enabled again; of
        ' those only weekly ones or one-time ones that have not run yet.
        For Each schedule In schedules
            If schedule.IsRecurring OrElse Not schedule.HasBeenExecuted Then
                filteredSchedules.Add(schedule)
            End If
        Next

        ' Sorted by next execution, soonest first. GetNextExecution returns a nullable value, and
        ' the default comparer puts entries with no next run ahead of all dated ones.
        filteredSchedules = filteredSchedules.OrderBy(Function(s) s.GetNextExecution(DateTime.Now)).ToList()

        For Each schedule In filteredSchedules
            Dim item As New ListViewItem(schedule.Name)
            ' The tag carries the entry itself, which GetSelectedScheduleIndex uses to find it in
            ' schedules.
            item.Tag = schedule

            If schedule.IsRecurring Then
                item.SubItems.Add(FormatRecurrenceDaysDisplay(schedule.RecurrenceDays))
            Else
                item.SubItems.Add(schedule.StartTime.ToString("dd/MM/yyyy"))
            End If

            item.SubItems.Add(schedule.StartTime.ToString("HH:mm:ss"))
            item.SubItems.Add(Localization.T("Scheduler_Duration_Minutes", schedule.DurationMinutes))
            item.SubItems.Add(If(schedule.IsEnabled, Localization.T("Scheduler_Status_Active"), Localization.T("Scheduler_Status_Disabled")))

            Dim nextExecution As String = ""

            If schedule.IsEnabled Then
                Dim nextExec = schedule.GetNextExecution(DateTime.Now)
                If nextExec.HasValue Then
                    Dim timeLeft As TimeSpan = nextExec.Value - DateTime.Now

                    ' Shows the largest whole unit. 1.5 days gives "1" day, 0.75 days gives 18
                    ' hours, and 40 minutes gives 40 minutes.
                    If timeLeft.TotalDays >= 1 Then
                        nextExecution = Localization.T("Scheduler_TimeLeft_Days", Math.Floor(timeLeft.TotalDays))
                    ElseIf timeLeft.TotalHours >= 1 Then
                        nextExecution = Localization.T("Scheduler_TimeLeft_Hours", Math.Floor(timeLeft.TotalHours))
                    Else
                        nextExecution = Localization.T("Scheduler_TimeLeft_Minutes", Math.Floor(timeLeft.TotalMinutes))
                    End If

                    ' For weekly entries the countdown is replaced by the date and time of the
                    ' next run.
                    If schedule.IsRecurring Then
                        nextExecution = Localization.T("Scheduler_NextExec_Recurring", nextExec.Value.ToString("dd/MM/yyyy HH:mm"))
                    End If
                Else
                    nextExecution = Localization.T("Scheduler_Status_Expired")
                End If
            Else
                nextExecution = Localization.T("Scheduler_Status_Disabled")
            End If

            item.SubItems.Add(nextExecution)
            lvSchedules.Items.Add(item)
        Next

        UpdateButtonStates()
    End Sub

    ''' <summary>
    ''' Days are sorted by enum value, which puts Sunday first. For example, {Monday, Sunday}
    ''' becomes the prefix followed by the short Sunday name, then the short Monday name. An empty
    ''' list gives an empty string with no prefix.
    ''' </summary>
    Private Function FormatRecurrenceDaysDisplay(days As List(Of DayOfWeek)) As String
        If days.Count = 0 Then
            Return ""
        Else

            Dim dayNames As New List(Of String)
            For Each day In days.OrderBy(Function(d) d)
                Select Case day
                    Case DayOfWeek.Monday
                        dayNames.Add(Localization.T("Day_Monday_Short"))
                    Case DayOfWeek.Tuesday
                        dayNames.Add(Localization.T("Day_Tuesday_Short"))
                    Case DayOfWeek.Wednesday
                        dayNames.Add(Localization.T("Day_Wednesday_Short"))
                    Case DayOfWeek.Thursday
                        dayNames.Add(Localization.T("Day_Thursday_Short"))
                    Case DayOfWeek.Friday
                        dayNames.Add(Localization.T("Day_Friday_Short"))
                    Case DayOfWeek.Saturday
                        dayNames.Add(Localization.T("Day_Saturday_Short"))
                    Case DayOfWeek.Sunday
                        dayNames.Add(Localization.T("Day_Sunday_Short"))
                End Select
            Next
            Dim prefix = Localization.T("Scheduler_RecurrencePrefix")
            Return $"{prefix} {String.Join(", ", dayNames)}"

        End If
    End Function

    ''' <summary>
    ''' Re-applies translations to the form, then rebuilds the texts set in code: headers, day
    ''' names, list rows and the edit title. The title follows isEditing.
    ''' </summary>
    Public Sub OnLanguageChanged() Implements ILanguageAware.OnLanguageChanged

        Localization.ApplyToForm(Me, True)

        UpdateListHeaders()
        PopulateDaysList()
        RefreshList()

        If lblEditTitle IsNot Nothing Then
            If isEditing Then
                lblEditTitle.Text = Localization.T("Scheduler_Lbl_EditTitle")
            Else
                lblEditTitle.Text = Localization.T("Scheduler_Lbl_NewTitle")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Wrapper passed to the shared LanguageChanged event. OnFormClosed removes the same handler so
    ''' a closed form is not called again or kept reachable by the event.
    ''' </summary>
    Private Sub HandleLanguageChanged()
        OnLanguageChanged()
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        RemoveHandler LanguageManager.LanguageChanged, AddressOf HandleLanguageChanged
        MyBase.OnFormClosed(e)
    End Sub

    Private Sub DtpEndDate_KeyDown(sender As Object, e As KeyEventArgs)
        HandleDatePickerNavigation(e)
    End Sub

    ''' <summary>
    ''' Each call returns the next name in the cycle day, month, year, then day again. The Static
    ''' counter keeps its value between calls.
    ''' </summary>
    Private Function GetSelectedDatePartName() As String
        Static partIndex As Integer = 0
        Dim result As String
        Select Case partIndex Mod 3
            Case 0
                partIndex += 1
                result = Localization.T("DatePicker_Day")
            Case 1
                partIndex += 1
                result = Localization.T("DatePicker_Month")
            Case 2
                partIndex += 1
                result = Localization.T("DatePicker_Year")
            Case Else
                partIndex = 1
                result = Localization.T("DatePicker_Day")
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Does nothing when the UseSR setting is off. Speech runs on a thread-pool thread so the UI
    ''' never waits for it. Each call creates its own ScreenReaderManager, and any failure, in
    ''' queuing or in speaking, is swallowed.
    ''' </summary>
    Private Sub SafeSpeak(text As String)
        Try
            If Not My.Settings.UseSR Then Exit Sub
            Call System.Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                                   Try
                                                                       Dim sr As New ScreenReaderManager()
                                                                       sr.SayString(text)
                                                                   Catch
                                                                   End Try
                                                               End Sub)
        Catch

        End Try
    End Sub

    Private Sub DtpStartDate_KeyDown(sender As Object, e As KeyEventArgs)
        HandleDatePickerNavigation(e)
    End Sub

    Private Sub DtpEndDate_Enter(sender As Object, e As EventArgs)
        ' Entering a picker restarts the part count at the day part.
        currentDatePartIndex = 0
    End Sub

    Private Sub DtpStartDate_Enter(sender As Object, e As EventArgs)
        currentDatePartIndex = 0
    End Sub

    ''' <summary>
    ''' Which date part the arrow keys last moved to: 0 for day, 1 for month, 2 for year. Both
    ''' pickers share it.
    ''' </summary>
    Private currentDatePartIndex As Integer = 0

    ''' <summary>
    ''' Right steps forward and Left steps back, wrapping in both directions. Left from day gives (0
    ''' − 1 + 3) Mod 3 = 2, which is year. The key is not marked handled, so the picker still moves
    ''' its own cursor.
    ''' </summary>
    Private Sub HandleDatePickerNavigation(e As KeyEventArgs)
        If e.KeyCode = Keys.Right OrElse e.KeyCode = Keys.Left Then

            If e.KeyCode = Keys.Right Then
                currentDatePartIndex = (currentDatePartIndex + 1) Mod 3
            ElseIf e.KeyCode = Keys.Left Then
                currentDatePartIndex = (currentDatePartIndex - 1 + 3) Mod 3
            End If

            ' A one-shot 150 ms timer delays the announcement after the key press. Each press
            ' creates its own timer, which stops and disposes itself on its first tick. Because it
            ' is a Windows Forms timer, the tick runs on the UI thread.
            Dim announceTimer As New Timer()
            announceTimer.Interval = 150
            AddHandler announceTimer.Tick, Sub(s, args)
                                               announceTimer.Stop()
                                               AnnounceCurrentDateField()
                                               announceTimer.Dispose()
                                           End Sub
            announceTimer.Start()
        End If
    End Sub

    Private Sub AnnounceCurrentDateField()
        Try
            Dim partName As String = ""

            ' Any index outside 0–2 leaves the name empty, so nothing is spoken.
            Select Case currentDatePartIndex
                Case 0
                    partName = Localization.T("DatePicker_Day")
                Case 1
                    partName = Localization.T("DatePicker_Month")
                Case 2
                    partName = Localization.T("DatePicker_Year")
            End Select

            If Not String.IsNullOrEmpty(partName) Then
                SafeSpeak(partName)
            End If

        Catch ex As Exception
        End Try
    End Sub


End Class
