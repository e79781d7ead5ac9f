''' <summary>
''' Holds the settings of one extra microphone and converts them to and from a pipe-separated
''' string. MultiMicConfiguration keeps a list of these, keyed by DeviceId, and saves the enabled
''' ones into five numbered settings, MultiMicConfig1 to MultiMicConfig5, next to MultiMicEnabled.
''' SaveToSettings and LoadFromSettings form the round trip, and FromSettingsString drops any slot
''' it cannot parse.
''' </summary>
Public Class AdditionalMicConfig
    
    Public Property DeviceId As String
    Public Property DeviceName As String
    Public Property GainPercent As Integer = 100
    Public Property IsMuted As Boolean = False
    Public Property LatencyCompensationMs As Integer = 0
    Public Property IsEnabled As Boolean = False

    Public Sub New()
    End Sub

    Public Sub New(deviceId As String, deviceName As String)
        Me.DeviceId = deviceId
        Me.DeviceName = deviceName
    End Sub

    Public Function GetLinearGain() As Single
        ' A GainPercent of 150 gives 1.5, and values outside 0–200 are clamped, so 250 gives 2.0
        ' and -20 gives 0.0.
        Dim baseGain As Single = GainPercent / 100.0F
        Return Math.Max(0.0F, Math.Min(2.0F, baseGain))
    End Function

    Public Function ToSettingsString() As String
        ' Produces text such as "id|Name|150|False|-10|True", and it reads back correctly only
        ' while DeviceId and DeviceName contain no "|".
        Return String.Join("|", New String() {DeviceId, DeviceName, GainPercent.ToString(), IsMuted.ToString(), LatencyCompensationMs.ToString(), IsEnabled.ToString()})
    End Function

    Public Shared Function FromSettingsString(data As String) As AdditionalMicConfig
        Try
            Dim parts = data.Split("|"c)
            ' Fewer than six fields, a parse failure or a null string all end in Nothing, and any
            ' fields after the sixth are ignored.
            If parts.Length >= 6 Then
                Return New AdditionalMicConfig With {
                    .DeviceId = parts(0),
                    .DeviceName = parts(1),
                    .GainPercent = Integer.Parse(parts(2)),
                    .IsMuted = Boolean.Parse(parts(3)),
                    .LatencyCompensationMs = Integer.Parse(parts(4)),
                    .IsEnabled = Boolean.Parse(parts(5))
                }
            End If
        Catch
        End Try
        Return Nothing
    End Function

End Class

Public Class MultiMicConfiguration

    Private additionalMics As New List(Of AdditionalMicConfig)

    Public Property IsEnabled As Boolean = False

    Public Function GetAdditionalMics() As List(Of AdditionalMicConfig)
        ' Returns a new list holding the same config objects, so adding or removing entries there
        ' leaves this list alone, but edits to an entry are shared.
        Return New List(Of AdditionalMicConfig)(additionalMics)
    End Function

    ''' <summary>
    ''' A null config is ignored, and a config whose DeviceId is already present is dropped, so the
    ''' first one added is kept.
    ''' </summary>
    Public Sub AddMic(config As AdditionalMicConfig)
        If config IsNot Nothing Then
            Dim exists = False
            For Each mic In additionalMics
                If mic.DeviceId = config.DeviceId Then
                    exists = True
                    Exit For
                End If
            Next
            If Not exists Then
                additionalMics.Add(config)
            End If
        End If
    End Sub

    Public Sub RemoveMic(deviceId As String)
        Dim micToRemove As AdditionalMicConfig = Nothing
        For Each mic In additionalMics
            If mic.DeviceId = deviceId Then
                micToRemove = mic
                Exit For
            End If
        Next

        If micToRemove IsNot Nothing Then
            additionalMics.Remove(micToRemove)
        End If
    End Sub

    Public Sub Clear()
        additionalMics.Clear()
        IsEnabled = False
    End Sub

    Public Function GetEnabledMicCount() As Integer
        Dim count = 0
        For Each mic In additionalMics
            If mic.IsEnabled Then count += 1
        Next
        Return count
    End Function

    ''' <summary>
    ''' Only enabled mics are written, into at most five slots. With three enabled, slots 1–3 get
    ''' strings and slots 4–5 are blanked so stale entries do not reload, and a sixth enabled mic is
    ''' not stored. Failures are logged, not rethrown.
    ''' </summary>
    Public Sub SaveToSettings()
        Try
            My.Settings.MultiMicEnabled = IsEnabled

            Dim enabledMics As New List(Of AdditionalMicConfig)
            For Each mic In additionalMics
                If mic.IsEnabled Then
                    enabledMics.Add(mic)
                End If
            Next

            For i = 0 To 4
                Dim settingName = $"MultiMicConfig{i + 1}"
                If i < enabledMics.Count Then
                    My.Settings(settingName) = enabledMics(i).ToSettingsString()
                Else
                    My.Settings(settingName) = ""
                End If
            Next

            My.Settings.Save()
            Logger.Info($"Salvati {enabledMics.Count} microfoni abilitati su {additionalMics.Count} totali", "MultiMicConfig")
        Catch ex As Exception
            Logger.Error($"Errore salvataggio configurazione multi-mic: {ex.Message}", "MultiMicConfig")
        End Try
    End Sub

    Public Sub LoadFromSettings()
        Try
            ' Clearing first makes loading replace the list instead of appending to it, and
            ' entries are added without the duplicate check of AddMic.
            additionalMics.Clear()

            IsEnabled = My.Settings.MultiMicEnabled

            For i = 0 To 4
                Dim settingName = $"MultiMicConfig{i + 1}"
                Dim configData As String = ""

                ' A missing or unreadable slot counts as empty and is skipped, so one bad slot
                ' does not stop the others from loading.
                Try
                    configData = My.Settings(settingName)?.ToString()
                Catch
                    configData = ""
                End Try

                If Not String.IsNullOrEmpty(configData) Then
                    Dim config = AdditionalMicConfig.FromSettingsString(configData)
                    If config IsNot Nothing Then
                        additionalMics.Add(config)
                    End If
                End If
            Next

            Logger.Info($"Configurazione multi-mic caricata: {additionalMics.Count} microfoni", "MultiMicConfig")
        Catch ex As Exception
            Logger.Error($"Errore caricamento configurazione multi-mic: {ex.Message}", "MultiMicConfig")
            ' A failure outside the per-slot handling leaves an empty, disabled configuration
            ' instead of a partial one.
            additionalMics.Clear()
            IsEnabled = False
        End Try
    End Sub

End Class
