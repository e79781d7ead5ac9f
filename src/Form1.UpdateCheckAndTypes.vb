' Holds three separate pieces. The first is an asynchronous update check on the main form, which
' logs and shows a localized error message if the check throws. The second is a context menu strip
' that lets the Left and Right arrow keys cycle the selection among its top-level items. The third
' is a recording schedule entry. ScheduleItem round-trips through a pipe-delimited settings string
' that has separate single and recurring layouts, and it computes its next run after a given time.
' It also records execution, so a single entry is never offered again once it has run.
Imports NAudio.Wave

Imports NAudio.CoreAudioApi

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Being an Async Sub, it cannot be awaited by callers, so any exception from the awaited check
    ''' must be caught here or it would escape on the UI context.
    ''' </summary>
    Private Async Sub CheckForUpdates()
        Try
            Dim updater As New GitHubUpdater()
            Await updater.CheckForUpdatesAsync(Me)
        Catch ex As Exception
            Logger.Error($"Errore check updates: {ex.Message}", "Main")
            MessageBox.Show(Me,
                Localization.T("Update_CheckError", ex.Message),
                Localization.T("App_Title"),
                MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Enum VerbosityLevel As Integer
        Essenziale = 0
        Dettagliata = 1
    End Enum

End Class

' === FRIENDLY CONTEXT MENU (keyboard accessibility) ===
Public Class FriendlyContextMenuStrip
    Inherits ContextMenuStrip

    ''' <summary>
    ''' Returns True when the key is consumed, and False only for Right on an item that has a
    ''' submenu. The selection wraps around: with 4 items, Right from index 3 goes to 0, and Left
    ''' with nothing selected (index -1) or from index 0 goes to 3.
    ''' </summary>
    Private Function HandleHorizontalKey(key As Keys) As Boolean
        Dim selectedIndex As Integer = -1

        ' Trova l'indice dell'elemento attivamente selezionato
        For i = 0 To Items.Count - 1
            If Items(i).Selected Then
                selectedIndex = i
                Exit For
            End If
        Next

        ' Returning False here lets the base handler open the submenu instead of moving to the
        ' next item.
        If key = Keys.Right AndAlso selectedIndex >= 0 Then
            Dim currItem = TryCast(Items(selectedIndex), ToolStripMenuItem)
            If currItem IsNot Nothing AndAlso currItem.HasDropDownItems Then
                Return False
            End If
        End If

        If Items.Count > 0 Then
            Dim nextIndex As Integer
            If key = Keys.Right Then
                nextIndex = If(selectedIndex < 0 OrElse selectedIndex >= Items.Count - 1, 0, selectedIndex + 1)
            Else
                nextIndex = If(selectedIndex <= 0, Items.Count - 1, selectedIndex - 1)
            End If
            Items(nextIndex).Select()
            Return True
        End If

        ' An empty menu still reports the key as handled, so the arrow is swallowed.
        Return True
    End Function

    ''' <summary>
    ''' ProcessCmdKey, ProcessDialogKey and OnKeyDown all route arrows to the same helper, so
    ''' whichever stage sees the key first consumes it and the base class never gets it.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        If (keyData = Keys.Left OrElse keyData = Keys.Right) Then
            If HandleHorizontalKey(keyData) Then
                Return True
            End If
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Protected Overrides Function ProcessDialogKey(keyData As Keys) As Boolean
        If (keyData = Keys.Left OrElse keyData = Keys.Right) Then
            If HandleHorizontalKey(keyData) Then
                Return True
            End If
        End If
        Return MyBase.ProcessDialogKey(keyData)
    End Function

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        If e.KeyCode = Keys.Left OrElse e.KeyCode = Keys.Right Then
            If HandleHorizontalKey(e.KeyCode) Then
                e.Handled = True
                Return
            End If
        End If
        MyBase.OnKeyDown(e)
    End Sub
End Class

' === SCHEDULED RECORDING SYSTEM ===
Public Class ScheduleItem
    Public Property Name As String
    Public Property StartTime As DateTime
    Public Property DurationMinutes As Integer
    Public Property IsEnabled As Boolean

    ' PROPRIETà PER RICORRENZA
    Public Property IsRecurring As Boolean = False            ' Se abilitata la ripetizione
    Public Property RecurrenceDays As New List(Of DayOfWeek)  ' Giorni della settimana selezionati
    Public Property EndDate As Date? = Nothing                ' Data di termine della ricorrenza

    ' PROPRIETà PER TRACCIARE ESECUZIONE
    Public Property HasBeenExecuted As Boolean = False        ' True se giù registrato (ricorrente o singolo)
    Public Property LastExecutionTime As DateTime? = Nothing  ' Ultima volta eseguito

    ''' <summary>
    ''' New entries default to starting one hour from now, lasting 60 minutes and being enabled.
    ''' </summary>
    Public Sub New()
        Name = ""
        StartTime = DateTime.Now.AddHours(1)
        DurationMinutes = 60
        IsEnabled = True
        IsRecurring = False
        RecurrenceDays = New List(Of DayOfWeek)
        EndDate = Nothing
    End Sub

    ' Metodo per ottenere la prossima esecuzione (considerando ricorrenze)
    Public Function GetNextExecution(fromTime As DateTime) As DateTime?
        ' A recurring entry with no selected days is treated as a single entry at StartTime.
        If Not IsRecurring OrElse RecurrenceDays.Count = 0 Then
            ' Evento singolo
            If HasBeenExecuted Then Return Nothing
            ' A past start that has not been executed gives DateTime.MinValue rather than Nothing,
            ' so callers can tell a due or missed entry apart from a finished one.
            Return If(StartTime > fromTime, StartTime, DateTime.MinValue)
        End If

        ' Evento ricorrente: cerca nei prossimi 14 giorni
        Dim searchDate = fromTime.Date
        ' Only the time of day is kept, truncated to whole seconds, and it is reapplied to each
        ' candidate date.
        Dim startOfDay As New TimeSpan(StartTime.Hour, StartTime.Minute, StartTime.Second)

        ' Scans today plus the next 13 days. For example, with a Monday 20:00 recurrence and
        ' fromTime on Monday at 21:00, offset 0 is skipped as already past, and offset 7 gives the
        ' following Monday at 20:00.
        For dayOffset = 0 To 13
            Dim checkDate = searchDate.AddDays(dayOffset)

            ' Se non è incluso nei giorni della settimana, salta
            If Not RecurrenceDays.Contains(checkDate.DayOfWeek) Then Continue For

            ' Crea datetime per questo giorno con orario originale
            Dim candidateTime = checkDate.Add(startOfDay)

            ' Se è già passato, cerca prossimo
            If candidateTime <= fromTime Then Continue For

            ' Se c'è una data di fine e siamo oltre, ritorna Nothing
            If EndDate IsNot Nothing AndAlso candidateTime.Date > EndDate.Value.Date Then
                ' Candidates only grow later, so the first one beyond EndDate ends the search.
                Return Nothing
            End If

            Return candidateTime
        Next

        Return Nothing
    End Function

    Public Function ToSettingsString() As String
        ' Formato: Nome|Data/OraInizio|Durata|Attivo|Esecuzione|LastExecution
        ' Formato ricorrente: Nome|Data/OraInizio|Durata|Attivo|RECURRING|DaysOfWeek|EndDate
        If Not IsRecurring Then
            Dim statusStr = If(HasBeenExecuted, "EXECUTED", "PENDING")
            Dim lastExec = If(LastExecutionTime.HasValue, LastExecutionTime.Value.ToString("yyyy-MM-dd HH:mm:ss"), "")
            ' Single entries store the start to the minute and the last execution to the second,
            ' with an empty last field when the entry never ran.
            Return $"{Name}|{StartTime:yyyy-MM-dd HH:mm}|{DurationMinutes}|{IsEnabled}|{statusStr}|{lastExec}"
        Else
            ' Formato ricorrente
            Dim daysStr = String.Join(",", RecurrenceDays.Select(Function(d) CInt(d)))
            ' The weekdays are written as their integer values, so Monday and Wednesday become
            ' "1,3".
            Dim endDateStr = If(EndDate.HasValue, EndDate.Value.ToString("yyyy-MM-dd"), "")
            Return $"{Name}|{StartTime:yyyy-MM-dd HH:mm}|{DurationMinutes}|{IsEnabled}|RECURRING|{daysStr}|{endDateStr}"
        End If
    End Function

    ''' <summary>
    ''' Fields are positional. Fewer than 4 fields, or any parse exception, yields Nothing. With 4
    ''' or 5 fields, the status fields are ignored and the constructor defaults apply.
    ''' </summary>
    Public Shared Function FromSettingsString(data As String) As ScheduleItem
        Try
            Dim parts = data.Split("|"c)
            If parts.Length >= 4 Then
                Dim item As New ScheduleItem With {
                    .Name = parts(0),
                    .StartTime = DateTime.Parse(parts(1)),
                    .DurationMinutes = Integer.Parse(parts(2)),
                    .IsEnabled = Boolean.Parse(parts(3))
                }

                ' Caso SINGOLO con esecuzione: formato: Nome|Data|Durata|Attivo|EXECUTED|LastExecTime
                If parts.Length >= 6 AndAlso parts(4) <> "RECURRING" Then
                    item.IsRecurring = False
                    If parts(4) = "EXECUTED" Then
                        item.HasBeenExecuted = True
                    End If
                    If Not String.IsNullOrEmpty(parts(5)) Then
                        item.LastExecutionTime = DateTime.Parse(parts(5))
                    End If
                End If

                ' Caso RICORRENTE: Nome|Data|Durata|Attivo|RECURRING|Giorni|DataFine
                If parts.Length >= 7 AndAlso parts(4) = "RECURRING" Then
                    item.IsRecurring = True

                    ' Giorni della settimana
                    If Not String.IsNullOrEmpty(parts(5)) Then
                        Dim dayNumbers = parts(5).Split(","c)
                        For Each dayStr In dayNumbers
                            ' Non-numeric day tokens are skipped silently rather than failing the
                            ' whole entry.
                            If Integer.TryParse(dayStr, Nothing) Then
                                item.RecurrenceDays.Add(CType(Integer.Parse(dayStr), DayOfWeek))
                            End If
                        Next
                    End If

                    ' Data fine
                    If Not String.IsNullOrEmpty(parts(6)) Then
                        item.EndDate = DateTime.Parse(parts(6))
                    End If
                End If

                Return item
            End If
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' A single entry is flagged, time-stamped and disabled, so it will not fire again. A recurring
    ''' entry only updates its timestamp, because GetNextExecution already moves past slots that lie
    ''' before the given time.
    ''' </summary>
    Public Sub MarkAsExecuted()
        If Not IsRecurring Then
            HasBeenExecuted = True
            LastExecutionTime = DateTime.Now
            IsEnabled = False
        Else
            LastExecutionTime = DateTime.Now
        End If
    End Sub
End Class
