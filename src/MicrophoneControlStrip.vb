' Shows one row of WinForms controls for a single audio device: an enable checkbox, a gain slider
' from 0 to 200 percent, a latency offset from -50 to 50 ms, a mute toggle and a test button.
' LoadConfiguration pushes an AdditionalMicConfig into the controls, and GetConfiguration builds a
' new one from them, so the controls themselves hold the state between those calls. The checkbox
' drives UpdateEnabledState, and the test button only raises TestRequested for the owner.
Imports NAudio.CoreAudioApi

Public Class MicrophoneControlStrip : Inherits UserControl

    ''' <summary>
    ''' Set once from the MMDevice and copied into every AdditionalMicConfig that GetConfiguration
    ''' builds.
    ''' </summary>
    Private _deviceId As String
    Private _deviceName As String
    Private currentConfig As MultiMicConfiguration

    Private chkEnable As CheckBox
    Private lblName As Label
    Private lblVolume As Label
    Private trkVolume As TrackBar
    Private lblVolumeValue As Label
    Private lblLatency As Label
    Private numLatency As NumericUpDown
    Private btnMute As Button
    Private btnTest As Button

    Public ReadOnly Property DeviceId As String
        Get
            Return _deviceId
        End Get
    End Property

    Public ReadOnly Property IsEnabled As Boolean
        Get
            Return chkEnable.Checked
        End Get
    End Property

    Public Event TestRequested(deviceId As String, deviceName As String)

    Public Sub New(device As MMDevice, config As MultiMicConfiguration)
        _deviceId = device.ID
        _deviceName = device.FriendlyName
        currentConfig = config
        ' Children sit at fixed pixel positions in two rows at y=10 and y=35, which the 80-pixel
        ' height is sized to hold.
        Height = 80
        BorderStyle = BorderStyle.FixedSingle
        BackColor = SystemColors.Control
        BuildControls()
    End Sub

    Private Sub BuildControls()

        chkEnable = New CheckBox With {
            .Text = "",
            .Left = 10,
            .Top = 10,
            .Width = 20,
            .AccessibleName = "Abilita microfono"
        }
        AddHandler chkEnable.CheckedChanged, AddressOf ChkEnable_CheckedChanged

        lblName = New Label With {
            .Text = _deviceName,
            .Left = 40,
            .Top = 12,
            .Width = 250,
            .AutoSize = False,
            .Font = New Font(Font, FontStyle.Bold),
            .AccessibleName = $"Nome microfono: {_deviceName}"
        }

        lblVolume = New Label With {
            .Text = Localization.T("MultiMic_Lbl_Volume"),
            .Tag = "MultiMic_Lbl_Volume",
            .Left = 10,
            .Top = 40,
            .AutoSize = True
        }

        ' The 0–200 range matches GainPercent, which AdditionalMicConfig.GetLinearGain maps to a
        ' factor of 0.0–2.0, so the default of 100 is unity gain.
        trkVolume = New TrackBar With {
            .Left = 80,
            .Top = 35,
            .Width = 150,
            .Height = 35,
            .Minimum = 0,
            .Maximum = 200,
            .Value = 100,
            .TickFrequency = 25,
            .SmallChange = 5,
            .LargeChange = 25,
            .AccessibleName = "Volume microfono"
        }
        AddHandler trkVolume.ValueChanged, AddressOf TrkVolume_ValueChanged

        lblVolumeValue = New Label With {
            .Text = "100%",
            .Left = 240,
            .Top = 40,
            .Width = 50,
            .AutoSize = False,
            .Font = New Font(Font, FontStyle.Bold)
        }

        lblLatency = New Label With {
            .Text = Localization.T("MultiMic_Lbl_Latency"),
            .Tag = "MultiMic_Lbl_Latency",
            .Left = 300,
            .Top = 40,
            .AutoSize = True
        }

        numLatency = New NumericUpDown With {
            .Left = 360,
            .Top = 37,
            .Width = 70,
            .Minimum = -50,
            .Maximum = 50,
            .Value = 0,
            .Increment = 1,
            .AccessibleName = "Compensazione latenza in millisecondi"
        }

        btnMute = New Button With {
            .Text = Localization.T("MultiMic_Btn_Mute"),
            .Tag = "MultiMic_Btn_Mute",
            .Left = 450,
            .Top = 35,
            .Width = 60,
            .Height = 26,
            .AccessibleName = Localization.T("MultiMic_Btn_Mute")
        }
        AddHandler btnMute.Click, AddressOf BtnMute_Click

        btnTest = New Button With {
            .Text = Localization.T("MultiMic_Btn_Test"),
            .Tag = "MultiMic_Btn_Test",
            .Left = 520,
            .Top = 35,
            .Width = 60,
            .Height = 26,
            .AccessibleName = Localization.T("MultiMic_Btn_Test")
        }
        AddHandler btnTest.Click, AddressOf BtnTest_Click

        Controls.AddRange(New Control() {chkEnable, lblName, lblVolume, trkVolume, lblVolumeValue, lblLatency, numLatency, btnMute, btnTest})

        ' Called once here so the disabled look matches the unchecked box, because setting Checked
        ' later only fires CheckedChanged when the value actually changes.
        UpdateEnabledState()
    End Sub

    Public Sub LoadConfiguration(config As AdditionalMicConfig)
        chkEnable.Checked = config.IsEnabled
        ' Stored values are clamped to the control ranges instead of being rejected, so a
        ' GainPercent of 250 becomes 200 and a latency of -80 becomes -50.
        trkVolume.Value = Math.Max(trkVolume.Minimum, Math.Min(trkVolume.Maximum, config.GainPercent))
        numLatency.Value = Math.Max(numLatency.Minimum, Math.Min(numLatency.Maximum, CDec(config.LatencyCompensationMs)))

        ' Mute has no field of its own: the red button colour is the state, and GetConfiguration
        ' and BtnMute_Click read it back. Restyling this button would therefore change the saved
        ' mute flag.
        If config.IsMuted Then
            btnMute.BackColor = Color.Red
            btnMute.ForeColor = Color.White
        Else
            btnMute.BackColor = SystemColors.Control
            btnMute.ForeColor = SystemColors.ControlText
        End If
    End Sub

    ''' <summary>
    ''' Builds a fresh object on every call and keeps no reference to it, so later edits in the
    ''' strip do not reach a result already returned.
    ''' </summary>
    Public Function GetConfiguration() As AdditionalMicConfig
        Return New AdditionalMicConfig(_deviceId, _deviceName) With {
            .IsEnabled = chkEnable.Checked,
            .GainPercent = trkVolume.Value,
            .LatencyCompensationMs = CInt(numLatency.Value),
            .IsMuted = (btnMute.BackColor = Color.Red)
        }
    End Function

    ''' <summary>
    ''' These assignments fire the normal handlers, so unchecking disables the inputs and the label
    ''' follows the slider.
    ''' </summary>
    Public Sub ResetToDefaults()
        chkEnable.Checked = False
        trkVolume.Value = 100
        numLatency.Value = 0
        btnMute.BackColor = SystemColors.Control
        btnMute.ForeColor = SystemColors.ControlText
    End Sub

    ''' <summary>
    ''' The checkbox and name label stay enabled so the row can be switched back on, and the strip
    ''' background changes to mark enabled rows.
    ''' </summary>
    Private Sub UpdateEnabledState()
        Dim enabledState = chkEnable.Checked
        trkVolume.Enabled = enabledState
        numLatency.Enabled = enabledState
        btnMute.Enabled = enabledState
        btnTest.Enabled = enabledState

        If enabledState Then
            BackColor = SystemColors.Window
        Else
            BackColor = SystemColors.Control
        End If
    End Sub

    Private Sub ChkEnable_CheckedChanged(sender As Object, e As EventArgs)
        UpdateEnabledState()
    End Sub

    Private Sub TrkVolume_ValueChanged(sender As Object, e As EventArgs)
        lblVolumeValue.Text = $"{trkVolume.Value}%"
        ' AccessibleName carries the current value so screen readers announce the new percentage.
        trkVolume.AccessibleName = $"Volume microfono: {trkVolume.Value} percento"
    End Sub

    Private Sub BtnMute_Click(sender As Object, e As EventArgs)
        If btnMute.BackColor = Color.Red Then
            btnMute.BackColor = SystemColors.Control
            btnMute.ForeColor = SystemColors.ControlText
        Else
            btnMute.BackColor = Color.Red
            btnMute.ForeColor = Color.White
        End If
    End Sub

    Private Sub BtnTest_Click(sender As Object, e As EventArgs)
        ' Only the event is raised, and any playback or testing of the device is left to the
        ' subscriber.
        RaiseEvent TestRequested(_deviceId, _deviceName)
    End Sub

    ''' <summary>
    ''' Rereads the same keys used in BuildControls after a language change, and the device name
    ''' label is left as it is.
    ''' </summary>
    Public Sub RefreshLocalization()
        lblVolume.Text = Localization.T("MultiMic_Lbl_Volume")
        lblLatency.Text = Localization.T("MultiMic_Lbl_Latency")
        btnMute.Text = Localization.T("MultiMic_Btn_Mute")
        btnTest.Text = Localization.T("MultiMic_Btn_Test")
        Refresh()
    End Sub

End Class
