' Dialog that lets the user enable up to five extra capture devices besides the primary
' microphone, and tune each one's gain, latency offset and mute. The constructor builds the
' controls and lists the active capture devices in a checked list. A dictionary keyed by row index
' holds the settings for each row, and the values already stored in the shared configuration are
' laid over them. Gain, latency and mute edits are saved and passed on at once through
' ApplyChangesCallback. The set of enabled devices is written into the configuration only by OK or
' Disable. SpeakAction, when set, announces each state change.
Imports System.Windows.Forms
Imports System.Drawing
Imports NAudio.CoreAudioApi

Public Class FormMultiMic
    Implements ILanguageAware

    ''' <summary>
    ''' Shared configuration object from the caller; it is cleared and refilled only in BtnOK_Click
    ''' and BtnDisable_Click, but SaveToSettings is also called after every value edit.
    ''' </summary>
    Private config As MultiMicConfiguration
    ''' <summary>
    ''' Owned by this form: created in the constructor, used by both device enumerations, and
    ''' disposed in OnFormClosing.
    ''' </summary>
    Private mmEnum As MMDeviceEnumerator
    ''' <summary>
    ''' Endpoint ID of the main microphone; that device is left out of the list and only its name is
    ''' shown.
    ''' </summary>
    Private primaryMicDeviceId As String

    ''' <summary>
    ''' Invoked with the device ID, gain percent, latency in milliseconds and mute flag after every
    ''' edit of the selected device's values.
    ''' </summary>
    Public Property ApplyChangesCallback As Action(Of String, Integer, Integer, Boolean)
    Public Property SpeakAction As Action(Of String)

    ''' <summary>
    ''' Maps a row index in lstMicrophones to the settings object for that row; LoadDevices fills
    ''' both in the same order, so key i describes item i.
    ''' </summary>
    Private deviceConfigs As New Dictionary(Of Integer, AdditionalMicConfig)
    ''' <summary>
    ''' -1 means no row is selected; the value handlers do nothing while it has no matching key.
    ''' </summary>
    Private currentSelectedIndex As Integer = -1

    ''' <summary>
    ''' The construction order matters: controls must exist before LoadDevices fills the list, and
    ''' deviceConfigs must be filled before LoadCurrentConfiguration indexes it. SpeakAction and
    ''' ApplyChangesCallback can only be assigned after New returns, so they are Nothing for any
    ''' events raised here.
    ''' </summary>
    Public Sub New(currentConfig As MultiMicConfiguration, primaryMicId As String)
        Me.Text = Localization.T("MultiMic_Title")
        Me.Tag = "MultiMic_Title"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Width = 700
        Me.Height = 550
        Me.KeyPreview = True

        Me.config = currentConfig
        Me.primaryMicDeviceId = primaryMicId
        Me.mmEnum = New MMDeviceEnumerator()

        BuildSimpleUI()
        LoadDevices()
        LoadCurrentConfiguration()

        ' Applica localizzazione + ricorsivamente a tutti i controlli del form
        Localization.ApplyToForm(Me, True)

        ' The subscription is undone in OnFormClosing; otherwise LanguageManager's event would
        ' keep a reference to this form after it closes.
        AddHandler LanguageManager.LanguageChanged, AddressOf HandleLanguageChanged
    End Sub

    ''' <summary>
    ''' Creates every control at fixed pixel positions. grpConfig starts disabled until a row is
    ''' selected. The trackbar spans 0 to 200 percent and the latency box spans -50 to 50; stored
    ''' values are clamped to these ranges on selection.
    ''' </summary>
    Private Sub BuildSimpleUI()
        lblPrimaryMic = New Label() With {.Text = Localization.T("MultiMic_Lbl_PrimaryMic"), .Tag = "MultiMic_Lbl_PrimaryMic", .Left = 20, .Top = 20, .AutoSize = True, .Font = New Font(Me.Font, FontStyle.Bold)}
        lblPrimaryMicName = New Label() With {.Text = GetPrimaryMicrophoneName(), .Left = 200, .Top = 20, .Width = 450, .AutoSize = False}

        lblInfo = New Label() With {.Text = Localization.T("MultiMic_Lbl_SelectMics"), .Left = 20, .Top = 50, .Width = 650, .AutoSize = False}
        ' CheckOnClick makes a single click both select a row and toggle its check, so
        ' SelectedIndexChanged and ItemCheck can both fire for one click.
        lstMicrophones = New CheckedListBox() With {.Left = 20, .Top = 80, .Width = 650, .Height = 200, .CheckOnClick = True, .IntegralHeight = False, .AccessibleName = Localization.T("MultiMic_Acc_MicList")}
        AddHandler lstMicrophones.SelectedIndexChanged, AddressOf LstMicrophones_SelectedIndexChanged
        AddHandler lstMicrophones.ItemCheck, AddressOf LstMicrophones_ItemCheck

        grpConfig = New GroupBox() With {.Text = Localization.T("MultiMic_Grp_DeviceConfig"), .Left = 20, .Top = 290, .Width = 650, .Height = 120, .Enabled = False}
        lblSelectedDevice = New Label() With {.Text = Localization.T("MultiMic_Lbl_NoDeviceSelected"), .Left = 10, .Top = 20, .Width = 620, .AutoSize = False, .Font = New Font(Me.Font, FontStyle.Bold)}

        lblVolume = New Label() With {.Text = Localization.T("MultiMic_Lbl_Volume"), .Tag = "MultiMic_Lbl_Volume", .Left = 10, .Top = 50, .AutoSize = True}
        trkVolume = New TrackBar() With {.Left = 80, .Top = 45, .Width = 200, .Height = 45, .Minimum = 0, .Maximum = 200, .Value = 100, .TickFrequency = 25, .SmallChange = 5, .LargeChange = 25, .AccessibleName = Localization.T("MultiMic_Acc_Volume")}
        AddHandler trkVolume.ValueChanged, AddressOf TrkVolume_ValueChanged
        lblVolumeValue = New Label() With {.Text = "100%", .Left = 290, .Top = 50, .Width = 60, .AutoSize = False, .Font = New Font(Me.Font, FontStyle.Bold)}

        lblLatency = New Label() With {.Text = Localization.T("MultiMic_Lbl_Latency"), .Tag = "MultiMic_Lbl_Latency", .Left = 360, .Top = 50, .AutoSize = True}
        numLatency = New NumericUpDown() With {.Left = 440, .Top = 47, .Width = 80, .Minimum = -50, .Maximum = 50, .Value = 0, .Increment = 1, .AccessibleName = Localization.T("MultiMic_Acc_Latency")}
        AddHandler numLatency.ValueChanged, AddressOf NumLatency_ValueChanged

        chkMute = New CheckBox() With {.Text = Localization.T("MultiMic_Btn_Mute"), .Tag = "MultiMic_Btn_Mute", .Left = 530, .Top = 48, .AutoSize = True}
        AddHandler chkMute.CheckedChanged, AddressOf ChkMute_CheckedChanged

        grpConfig.Controls.AddRange({lblSelectedDevice, lblVolume, trkVolume, lblVolumeValue, lblLatency, numLatency, chkMute})

        btnDisable = New Button() With {.Text = Localization.T("MultiMic_Btn_Disable"), .Tag = "MultiMic_Btn_Disable", .Left = 20, .Top = 430, .Width = 160, .Height = 32, .ForeColor = Color.DarkRed}
        AddHandler btnDisable.Click, AddressOf BtnDisable_Click

        ' Because the button carries DialogResult.OK, the form closes after BtnOK_Click returns;
        ' the handler only has to rebuild the configuration.
        btnOK = New Button() With {.Text = "OK", .Left = 470, .Top = 430, .Width = 90, .Height = 32, .DialogResult = DialogResult.OK}
        Me.AcceptButton = btnOK
        AddHandler btnOK.Click, AddressOf BtnOK_Click

        ' Cancel closes without rebuilding config, but it does not undo values already saved and
        ' sent through ApplyChangesCallback.
        btnCancel = New Button() With {.Text = Localization.T("Btn_Cancel"), .Left = 570, .Top = 430, .Width = 90, .Height = 32, .DialogResult = DialogResult.Cancel}
        Me.CancelButton = btnCancel

        Me.Controls.AddRange({lblPrimaryMic, lblPrimaryMicName, lblInfo, lstMicrophones, grpConfig, btnDisable, btnOK, btnCancel})
    End Sub

    ''' <summary>
    ''' Every active capture endpoint other than the primary gets a row and a disabled settings
    ''' object with the same index. The index advances only for added devices, so the keys stay
    ''' 0..n-1. On any exception a message box is shown, and rows added before the failure remain.
    ''' </summary>
    Private Sub LoadDevices()
        Try
            lstMicrophones.Items.Clear()
            deviceConfigs.Clear()
            Dim devices = mmEnum.EnumerateAudioEndPoints(DataFlow.Capture, DeviceState.Active)
            Dim index As Integer = 0
            For Each device As MMDevice In devices
                If device.ID <> primaryMicDeviceId Then
                    lstMicrophones.Items.Add(device.FriendlyName)
                    Dim micConfig As New AdditionalMicConfig(device.ID, device.FriendlyName) With {.IsEnabled = False}
                    deviceConfigs(index) = micConfig
                    index += 1
                End If
            Next
            ' With no rows the list is disabled; otherwise the info label's template receives the
            ' row count, e.g. three devices fill {0} with 3.
            If lstMicrophones.Items.Count = 0 Then
                lblInfo.Text = Localization.T("MultiMic_Msg_NoDevicesAvailable")
                lstMicrophones.Enabled = False
            Else
                lblInfo.Text = String.Format(Localization.T("MultiMic_Lbl_FoundMics"), lstMicrophones.Items.Count)
            End If
        Catch ex As Exception
            MessageBox.Show(Me, "Errore caricamento dispositivi: " & ex.Message, Localization.T("MultiMic_Title"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Copies stored values onto the freshly built settings by matching DeviceId. A stored
    ''' microphone whose device is not active now has no row, so it is left out when OK rebuilds the
    ''' configuration.
    ''' </summary>
    Private Sub LoadCurrentConfiguration()
        Dim existingMics = config.GetAdditionalMics()
        For i As Integer = 0 To lstMicrophones.Items.Count - 1
            Dim micConfig = deviceConfigs(i)
            Dim existing = existingMics.FirstOrDefault(Function(c) c.DeviceId = micConfig.DeviceId)
            If existing IsNot Nothing Then
                micConfig.IsEnabled = existing.IsEnabled
                micConfig.GainPercent = existing.GainPercent
                micConfig.LatencyCompensationMs = existing.LatencyCompensationMs
                micConfig.IsMuted = existing.IsMuted
                ' SetItemChecked raises ItemCheck when the state changes, so restored checks also
                ' pass through the five-device cap and set IsEnabled again.
                lstMicrophones.SetItemChecked(i, micConfig.IsEnabled)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Loads the selected device's settings into the group controls. currentSelectedIndex is
    ''' updated first, so value-changed events raised by these assignments write to the newly
    ''' selected device.
    ''' </summary>
    Private Sub LstMicrophones_SelectedIndexChanged(sender As Object, e As EventArgs)
        currentSelectedIndex = lstMicrophones.SelectedIndex
        If currentSelectedIndex >= 0 AndAlso deviceConfigs.ContainsKey(currentSelectedIndex) Then
            Dim micConfig = deviceConfigs(currentSelectedIndex)
            grpConfig.Enabled = True
            lblSelectedDevice.Text = micConfig.DeviceName
            ' Out-of-range stored values are clamped. For example, a gain of 250 sets the slider
            ' to 200; if the slider was not already at 200, the ValueChanged event writes 200
            ' back, saves and calls ApplyChangesCallback.
            trkVolume.Value = Math.Max(trkVolume.Minimum, Math.Min(trkVolume.Maximum, micConfig.GainPercent))
            numLatency.Value = Math.Max(numLatency.Minimum, Math.Min(numLatency.Maximum, CDec(micConfig.LatencyCompensationMs)))
            chkMute.Checked = micConfig.IsMuted

            If SpeakAction IsNot Nothing Then
                If lstMicrophones.GetItemChecked(currentSelectedIndex) Then
                    SpeakAction.Invoke(String.Format(Localization.T("Say_MicEnabledStatus"), micConfig.DeviceName))
                Else
                    SpeakAction.Invoke(String.Format(Localization.T("Say_MicDisabledStatus"), micConfig.DeviceName))
                End If
            End If
        Else
            grpConfig.Enabled = False
            lblSelectedDevice.Text = Localization.T("MultiMic_Lbl_NoDeviceSelected")
        End If
    End Sub

    ''' <summary>
    ''' ItemCheck fires before the check state changes, so GetItemChecked still returns the old
    ''' values, and the row being changed is excluded from the count. If five other rows are already
    ''' checked, the new check is reverted through e.NewValue. For example, with rows 0-4 checked,
    ''' checking row 5 counts 5 and is refused.
    ''' </summary>
    Private Sub LstMicrophones_ItemCheck(sender As Object, e As ItemCheckEventArgs)
        If e.Index >= 0 AndAlso deviceConfigs.ContainsKey(e.Index) Then
            Dim micConfig = deviceConfigs(e.Index)
            Dim isChecked = (e.NewValue = CheckState.Checked)

            If isChecked Then
                Dim checkedCount As Integer = 0
                For i As Integer = 0 To lstMicrophones.Items.Count - 1
                    If i <> e.Index AndAlso lstMicrophones.GetItemChecked(i) Then
                        checkedCount += 1
                    End If
                Next

                If checkedCount >= 5 Then
                    e.NewValue = CheckState.Unchecked
                    micConfig.IsEnabled = False
                    MessageBox.Show(Me, Localization.T("MultiMic_Msg_MaxMicsReached"), Localization.T("MultiMic_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    If SpeakAction IsNot Nothing Then SpeakAction.Invoke(Localization.T("Say_MaxMicsReached"))
                    Return
                End If
            End If

            ' Unchecking never meets the cap and comes straight here.
            micConfig.IsEnabled = isChecked
            If SpeakAction IsNot Nothing Then
                If isChecked Then
                    SpeakAction.Invoke(String.Format(Localization.T("Say_MicEnabledStatus"), micConfig.DeviceName))
                Else
                    SpeakAction.Invoke(String.Format(Localization.T("Say_MicDisabledStatus"), micConfig.DeviceName))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the value in the label and the accessible name, then stores it on the selected device,
    ''' saves, and forwards all four current values for that device.
    ''' </summary>
    Private Sub TrkVolume_ValueChanged(sender As Object, e As EventArgs)
        lblVolumeValue.Text = $"{trkVolume.Value}%"
        trkVolume.AccessibleName = $"Volume microfono: {trkVolume.Value} percento"
        If currentSelectedIndex >= 0 AndAlso deviceConfigs.ContainsKey(currentSelectedIndex) Then
            Dim micConfig = deviceConfigs(currentSelectedIndex)
            micConfig.GainPercent = trkVolume.Value
            config.SaveToSettings()
            If ApplyChangesCallback IsNot Nothing Then
                ApplyChangesCallback.Invoke(micConfig.DeviceId, micConfig.GainPercent, micConfig.LatencyCompensationMs, micConfig.IsMuted)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The spinner's decimal value becomes whole milliseconds through Convert.ToInt32, followed by
    ''' the same save-and-forward path as the volume handler.
    ''' </summary>
    Private Sub NumLatency_ValueChanged(sender As Object, e As EventArgs)
        If currentSelectedIndex >= 0 AndAlso deviceConfigs.ContainsKey(currentSelectedIndex) Then
            Dim micConfig = deviceConfigs(currentSelectedIndex)
            micConfig.LatencyCompensationMs = Convert.ToInt32(numLatency.Value)
            config.SaveToSettings()
            If ApplyChangesCallback IsNot Nothing Then
                ApplyChangesCallback.Invoke(micConfig.DeviceId, micConfig.GainPercent, micConfig.LatencyCompensationMs, micConfig.IsMuted)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same save-and-forward path as the other value handlers, then the new mute state is
    ''' announced.
    ''' </summary>
    Private Sub ChkMute_CheckedChanged(sender As Object, e As EventArgs)
        If currentSelectedIndex >= 0 AndAlso deviceConfigs.ContainsKey(currentSelectedIndex) Then
            Dim micConfig = deviceConfigs(currentSelectedIndex)
            micConfig.IsMuted = chkMute.Checked
            config.SaveToSettings()
            If ApplyChangesCallback IsNot Nothing Then
                ApplyChangesCallback.Invoke(micConfig.DeviceId, micConfig.GainPercent, micConfig.LatencyCompensationMs, micConfig.IsMuted)
            End If

            If SpeakAction IsNot Nothing Then
                If chkMute.Checked Then SpeakAction.Invoke(Localization.T("Say_MicMuted")) Else SpeakAction.Invoke(Localization.T("Say_MicUnmuted"))
            End If
        End If
    End Sub

    ''' <summary>
    ''' After Yes, empties and saves the configuration and closes with OK, so the caller gets the
    ''' same result as from the OK button; No leaves everything unchanged.
    ''' </summary>
    Private Sub BtnDisable_Click(sender As Object, e As EventArgs)
        Dim result = MessageBox.Show(Me, Localization.T("MultiMic_Msg_ConfirmDisable"), Localization.T("MultiMic_Title"), MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
        If result = DialogResult.Yes Then
            config.Clear()
            config.SaveToSettings()
            If SpeakAction IsNot Nothing Then SpeakAction.Invoke(Localization.T("Say_MultiMicDisabled"))
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the configuration from scratch: every row whose settings are enabled is added, and
    ''' the feature flag is on only if at least one was. For example, two checked rows give two
    ''' AddMic calls, IsEnabled True and a count of 2 in the announcement; with none checked, config
    ''' stays empty and disabled.
    ''' </summary>
    Private Sub BtnOK_Click(sender As Object, e As EventArgs)
        config.Clear()
        Dim enabledCount As Integer = 0
        For Each kvp In deviceConfigs
            Dim micConfig = kvp.Value
            If micConfig.IsEnabled Then
                config.AddMic(micConfig)
                enabledCount += 1
            End If
        Next
        config.IsEnabled = (enabledCount > 0)
        config.SaveToSettings()
        If SpeakAction IsNot Nothing Then
            If config.IsEnabled Then SpeakAction.Invoke(String.Format(Localization.T("Say_MultiMicConfigured"), enabledCount)) Else SpeakAction.Invoke(Localization.T("Say_MultiMicDisabled"))
        End If
    End Sub

    ''' <summary>
    ''' Searches the active capture endpoints for the primary ID. If it is not found, or the
    ''' enumeration throws, the exception is swallowed and the placeholder text is returned.
    ''' </summary>
    Private Function GetPrimaryMicrophoneName() As String
        Try
            Dim devices = mmEnum.EnumerateAudioEndPoints(DataFlow.Capture, DeviceState.Active)
            For Each device As MMDevice In devices
                If device.ID = primaryMicDeviceId Then Return device.FriendlyName
            Next
        Catch
        End Try
        Return "[Sconosciuto]"
    End Function

    ''' <summary>
    ''' Removes the language subscription and disposes the enumerator before the base class raises
    ''' FormClosing.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        RemoveHandler LanguageManager.LanguageChanged, AddressOf HandleLanguageChanged
        If mmEnum IsNot Nothing Then
            mmEnum.Dispose()
            mmEnum = Nothing
        End If
        MyBase.OnFormClosing(e)
    End Sub

    Private Sub HandleLanguageChanged()
        OnLanguageChanged()
    End Sub

    ''' <summary>
    ''' Re-applies translations to the controls and reloads the primary device name, which is device
    ''' text rather than a translation key and carries no Tag.
    ''' </summary>
    Public Sub OnLanguageChanged() Implements ILanguageAware.OnLanguageChanged
        Localization.ApplyToForm(Me, True)
        lblPrimaryMicName.Text = GetPrimaryMicrophoneName()
        Me.Refresh()
    End Sub
End Class
