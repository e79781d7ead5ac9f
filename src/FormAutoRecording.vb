' Builds and runs the auto-recording settings dialog. The constructor loads an
' AutoRecordingConfiguration from settings, InitializeControls creates every control, and
' LoadConfigToUI copies the configuration into them while isInitializing is set. OK copies the
' controls back with SaveUIToConfig, validates, and only then writes settings and closes; Restore
' defaults resets the in-memory configuration and reloads the controls. A live trigger test gets
' the microphone selected in the owning Form1 through reflection and feeds captured samples to a
' TriggerDetector from the capture callback. A UI timer refreshes a level meter from testBuffer,
' the same array the callback fills, and StopTestTrigger and OnFormClosing release the capture and
' timer.
Imports System.Reflection
Imports NAudio.Wave
Imports NAudio.CoreAudioApi

''' <summary>
''' Form di configurazione Auto-Recording
''' Gestisce UI, validazione, test trigger, keyboard navigation
''' </summary>
Public Class FormAutoRecording
    Inherits Form

    ' ===== PROPRIETÀ =====

    ' Configurazione
    Private config As AutoRecordingConfiguration

    ' Flag inizializzazione
    Private isInitializing As Boolean = False

    ' Throttling annuncio sliders
    Private lastSliderAnnounce As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Minimum gap between spoken slider values. Both threshold handlers compare against the single
    ''' lastSliderAnnounce, so the two sliders share one window: an announcement at 0 ms silences a
    ''' change on either slider at 200 ms, and a change at 310 ms is spoken again.
    ''' </summary>
    Private Const SLIDER_ANNOUNCE_THROTTLE_MS As Integer = 300

    ' Test trigger
    Private testCapture As WasapiCapture = Nothing
    ''' <summary>
    ''' UI-thread timer that redraws the level meter while a test runs; Nothing whenever no test is
    ''' active.
    ''' </summary>
    Private testTimer As Timer = Nothing
    ''' <summary>
    ''' Built from the on-screen slider and delay values, not from saved settings, so a test
    ''' reflects edits not yet confirmed with OK.
    ''' </summary>
    Private testDetector As TriggerDetector = Nothing
    ''' <summary>
    ''' Written by the capture callback and read by the timer tick. It grows to fit the largest
    ''' callback and never shrinks, so entries past the latest callback's length still hold older
    ''' samples.
    ''' </summary>
    Private testBuffer() As Single = Nothing

    ' Sintesi vocale
    Public Property SpeakAction As Action(Of String)


    ' ===== CONSTRUCTOR =====

    Public Sub New()
        ' Inizializza Form
        Me.Text = "Configurazione Auto-Recording"
        ' Every control is placed with absolute coordinates against this size, and the fixed
        ' border with no maximize keeps the layout from being stretched.
        Me.Size = New Size(600, 750)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ShowInTaskbar = False
        Me.Font = New Font("Segoe UI", 9.0F)
        Me.Tag = "FormAutoRec_Title"  ' Lingua dinamica

        ' NO AcceptButton/CancelButton automatici (causano doppi trigger da Enter/Esc)
        Me.AcceptButton = Nothing
        ' InitializeControls, called below, assigns btnOK and btnCancel to AcceptButton and
        ' CancelButton at its end, so these Nothing values do not last past construction.
        Me.CancelButton = Nothing

        ' Crea e carica configurazione
        config = New AutoRecordingConfiguration()
        ' The configuration must exist before LoadConfigToUI reads it. InitializeControls, in
        ' between, only builds controls with their own hard-coded starting values.
        config.LoadFromSettings()

        ' Inizializza controlli UI
        InitializeControls()

        ' Carica valori in UI
        LoadConfigToUI()

        ' Wire default combo behavior for accessibility support
        ' Auto-select: If user doesn't interact with combo after Tab/Enter/Click, select first item
        ComboDefaults.WireDefaultComboBehavior(Me)
    End Sub

    ' ===== INIZIALIZZAZIONE CONTROLLI =====

    Private Sub InitializeControls()
        ' Raised for the whole build so the mode-change handler, which checks this flag, stays
        ' inert; it is cleared again at the end of this method.
        isInitializing = True

        ' Layout stays suspended until every group and button has been added, then ResumeLayout
        ' and PerformLayout run a single pass.
        Me.SuspendLayout()

        ' ===== GRUPPO: MODALITÀ =====
        grpMode = New GroupBox With {
            .Text = Localization.T("FormAutoRec_GroupMode"),
            .Left = 20,
            .Top = 20,
            .Width = 560,
            .Height = 120,
            .Tag = "FormAutoRec_GroupMode",
            .AccessibleName = Localization.T("FormAutoRec_GroupMode"),
            .AccessibleRole = AccessibleRole.Grouping
        }

        lblMode = New Label With {
            .Text = Localization.T("FormAutoRec_LblMode"),
            .Left = 20,
            .Top = 30,
            .AutoSize = True,
            .Tag = "FormAutoRec_LblMode",
            .TabStop = False
        }

        ' Item order defines the index mapping shared by LoadConfigToUI and SaveUIToConfig: 0
        ' Disabled, 1 AutoStart, 2 AutoPause. Reordering these items means changing both Select
        ' Case blocks.
        cboMode = New ComboBox With {
            .Left = 180,
            .Top = 27,
            .Width = 360,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Tag = "FormAutoRec_Mode",
            .AccessibleName = Localization.T("FormAutoRec_LblMode")
        }
        cboMode.Items.Add(Localization.T("FormAutoRec_ModeDisabled"))
        cboMode.Items.Add(Localization.T("FormAutoRec_ModeSegments"))
        cboMode.Items.Add(Localization.T("FormAutoRec_ModePause"))
        cboMode.SelectedIndex = 0

        ' Starts disabled; UpdateControlsEnabledState enables it only when the mode index is above
        ' 0 and unchecks it when the mode goes back to 0.
        chkAutoStart = New CheckBox With {
            .Text = Localization.T("FormAutoRec_ChkAutoStart"),
            .Left = 20,
            .Top = 65,
            .Width = 520,
            .Height = 40,
            .AutoSize = False,
            .Checked = False,
            .Enabled = False,
            .Tag = "FormAutoRec_ChkAutoStart",
            .AccessibleName = Localization.T("FormAutoRec_ChkAutoStart")
        }

        grpMode.Controls.AddRange(New Control() {lblMode, cboMode, chkAutoStart})

        ' ===== GRUPPO: RILEVAZIONE TRIGGER =====
        grpDetection = New GroupBox With {
            .Text = Localization.T("FormAutoRec_GroupDetection"),
            .Left = 20,
            .Top = 150,
            .Width = 560,
            .Height = 190,
            .Tag = "FormAutoRec_GroupDetection",
            .AccessibleName = Localization.T("FormAutoRec_GroupDetection"),
            .AccessibleRole = AccessibleRole.Grouping
        }

        lblTriggerSource = New Label With {
            .Text = Localization.T("FormAutoRec_LblTriggerSource"),
            .Left = 20,
            .Top = 30,
            .AutoSize = True,
            .Tag = "FormAutoRec_LblTriggerSource",
            .TabStop = False
        }

        ' Index mapping shared by the load and save blocks: 0 Mic, 1 LoopbackOnly, 2 Both, 3
        ' AnyMic, matching the order of the Items.Add calls below.
        cboTriggerSource = New ComboBox With {
            .Left = 180,
            .Top = 27,
            .Width = 360,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Tag = "FormAutoRec_TriggerSource",
            .AccessibleName = Localization.T("FormAutoRec_LblTriggerSource")
        }
        cboTriggerSource.Items.Add(Localization.T("FormAutoRec_SourceMicOnly"))
        cboTriggerSource.Items.Add(Localization.T("FormAutoRec_SourceLoopOnly"))
        cboTriggerSource.Items.Add(Localization.T("FormAutoRec_SourceBoth"))
        cboTriggerSource.Items.Add(Localization.T("FormAutoRec_SourceAnyMic"))
        cboTriggerSource.SelectedIndex = 0

        lblStartThreshold = New Label With {
            .Text = Localization.T("FormAutoRec_LblStartThreshold"),
            .Left = 20,
            .Top = 63,
            .AutoSize = True,
            .Tag = "FormAutoRec_LblStartThreshold",
            .TabStop = False
        }

        ' Range -60 to -10 dB in 1 dB steps. LoadConfigToUI assigns CInt of the stored threshold
        ' here, and a WinForms TrackBar throws ArgumentOutOfRangeException for a Value outside
        ' Minimum..Maximum, so stored thresholds have to stay in this range.
        trkStartThreshold = New AccessibleTrackBar With {
            .Left = 180,
            .Top = 58,
            .Width = 300,
            .Height = 45,
            .Minimum = -60,
            .Maximum = -10,
            .Value = -40,
            .TickFrequency = 5,
            .SmallChange = 1,
            .LargeChange = 5,
            .Orientation = Orientation.Horizontal,
            .AccessibleName = Localization.T("FormAutoRec_LblStartThreshold"),
            .AccessibleRole = AccessibleRole.Slider,
            .AccessibleDescription = "",
            .RightToLeft = RightToLeft.Yes  ' Abilita accessibilità
        }


        ' Initial text mirrors the slider's starting -40. After that, LoadConfigToUI and
        ' TrkStartThreshold_ValueChanged keep it in step with the slider.
        lblStartThresholdValue = New Label With {
            .Left = 490,
            .Top = 63,
            .Width = 60,
            .Text = "-40 dB",
            .TextAlign = ContentAlignment.MiddleLeft,
            .AutoSize = False,
            .TabStop = False
        }


        lblStopThreshold = New Label With {
            .Text = Localization.T("FormAutoRec_LblStopThreshold"),
            .Left = 20,
            .Top = 98,
            .AutoSize = True,
            .Tag = "FormAutoRec_LblStopThreshold",
            .TabStop = False
        }

        ' Same -60..-10 range as the start slider, starting 10 dB lower at -50. The detector
        ' receives both values as they are, with no ordering check here.
        trkStopThreshold = New AccessibleTrackBar With {
            .Left = 180,
            .Top = 93,
            .Width = 300,
            .Height = 45,
            .Minimum = -60,
            .Maximum = -10,
            .Value = -50,
            .TickFrequency = 5,
            .SmallChange = 1,
            .LargeChange = 5,
            .Orientation = Orientation.Horizontal,
            .AccessibleName = Localization.T("FormAutoRec_LblStopThreshold"),
            .AccessibleRole = AccessibleRole.Slider,
            .AccessibleDescription = "",
            .RightToLeft = RightToLeft.Yes  ' Abilita accessibilità
        }


        lblStopThresholdValue = New Label With {
            .Left = 490,
            .Top = 98,
            .Width = 60,
            .Text = "-50 dB",
            .TextAlign = ContentAlignment.MiddleLeft,
            .TabStop = False
        }

        lblStopDelay = New Label With {
            .Text = Localization.T("FormAutoRec_LblStopDelay"),
            .Left = 20,
            .Top = 133,
            .AutoSize = True,
            .Tag = "FormAutoRec_LblStopDelay",
            .TabStop = False
        }

        ' 100 to 10000 ms in steps of 100. NumericUpDown also throws when given a value outside
        ' its range, and LoadConfigToUI assigns config.StopDelayMs directly.
        numStopDelay = New NumericUpDown With {
            .Left = 180,
            .Top = 130,
            .Width = 100,
            .Minimum = 100,
            .Maximum = 10000,
            .Value = 2000,
            .Increment = 100,
            .AccessibleName = Localization.T("FormAutoRec_LblStopDelay") & ", MS"
        }

        lblStopDelayUnit = New Label With {
            .Text = Localization.T("FormAutoRec_UnitMs"),
            .Left = 290,
            .Top = 133,
            .AutoSize = True,
            .Tag = "FormAutoRec_UnitMs",
            .TabStop = False
        }

        grpDetection.Controls.AddRange(New Control() {
            lblTriggerSource, cboTriggerSource,
            lblStartThreshold, trkStartThreshold, lblStartThresholdValue,
            lblStopThreshold, trkStopThreshold, lblStopThresholdValue,
            lblStopDelay, numStopDelay, lblStopDelayUnit
        })

        ' ===== GRUPPO: TEST TRIGGER =====
        grpTest = New GroupBox With {
            .Text = Localization.T("FormAutoRec_GroupTest"),
            .Left = 20,
            .Top = 570,
            .Width = 560,
            .Height = 110,
            .Tag = "FormAutoRec_GroupTest",
            .AccessibleName = Localization.T("FormAutoRec_GroupTest"),
            .AccessibleRole = AccessibleRole.Grouping
        }

        btnStartTest = New Button With {
            .Text = Localization.T("FormAutoRec_BtnStartTest"),
            .Left = 20,
            .Top = 25,
            .Width = 120,
            .Height = 30,
            .Tag = "FormAutoRec_BtnStartTest",
            .AccessibleName = Localization.T("FormAutoRec_BtnStartTest")
        }

        ' Starts disabled. BtnStartTest_Click and StopTestTrigger swap the Enabled state of the
        ' two test buttons, so only one of them is usable at a time.
        btnStopTest = New Button With {
            .Text = Localization.T("FormAutoRec_BtnStopTest"),
            .Left = 150,
            .Top = 25,
            .Width = 120,
            .Height = 30,
            .Enabled = False,
            .Tag = "FormAutoRec_BtnStopTest",
            .AccessibleName = Localization.T("FormAutoRec_BtnStopTest")
        }

        ' Filled by OnTestTimerTick, which maps peaks from -60 to 0 dB onto this 0 to 100 scale.
        pbarTestLevel = New ProgressBar With {
            .Left = 20,
            .Top = 65,
            .Width = 380,
            .Height = 20,
            .Minimum = 0,
            .Maximum = 100,
            .Value = 0,
            .AccessibleName = Localization.T("FormAutoRec_TestLevelBar")
        }

        lblTestLevel = New Label With {
            .Left = 410,
            .Top = 65,
            .Width = 130,
            .Height = 20,
            .Text = Localization.T("FormAutoRec_TestIdle"),
            .TextAlign = ContentAlignment.MiddleLeft,
            .Tag = "FormAutoRec_TestIdle",  ' Lingua dinamica
            .TabStop = False
        }

        ' Stays empty until the detector reports a trigger; OnTestTriggerActivated writes it and
        ' OnTestTriggerReleased clears it.
        lblTestStatus = New Label With {
            .Left = 290,
            .Top = 30,
            .Width = 250,
            .Height = 20,
            .Text = "",
            .ForeColor = Color.Green,
            .Font = New Font(Me.Font, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleLeft,
            .TabStop = False
        }

        grpTest.Controls.AddRange(New Control() {
            btnStartTest, btnStopTest, pbarTestLevel, lblTestLevel, lblTestStatus
        })

        ' ===== GRUPPO: OPZIONI AVANZATE =====
        grpAdvanced = New GroupBox With {
            .Text = Localization.T("FormAutoRec_GroupAdvanced"),
            .Left = 20,
            .Top = 350,
            .Width = 560,
            .Height = 210,
            .Tag = "FormAutoRec_GroupAdvanced",
            .AccessibleName = Localization.T("FormAutoRec_GroupAdvanced"),
            .AccessibleRole = AccessibleRole.Grouping
        }

        lblPreRoll = New Label With {
            .Text = Localization.T("FormAutoRec_LblPreRoll"),
            .Left = 20,
            .Top = 30,
            .AutoSize = True,
            .Tag = "FormAutoRec_LblPreRoll",
            .TabStop = False
        }

        ' 0 to 2000 ms. As with the other numeric fields, the loaded config value must lie inside
        ' this range.
        numPreRoll = New NumericUpDown With {
            .Left = 180,
            .Top = 27,
            .Width = 100,
            .Minimum = 0,
            .Maximum = 2000,
            .Value = 500,
            .Increment = 100,
            .AccessibleName = Localization.T("FormAutoRec_LblPreRoll") & "MS"
        }

        lblPreRollUnit = New Label With {
            .Text = Localization.T("FormAutoRec_UnitMs"),
            .Left = 290,
            .Top = 30,
            .AutoSize = True,
            .Tag = "FormAutoRec_UnitMs",
            .TabStop = False
        }

        chkAnnouncements = New CheckBox With {
            .Text = Localization.T("FormAutoRec_ChkAnnouncements"),
            .Left = 20,
            .Top = 60,
            .Width = 520,
            .AutoSize = False,
            .Checked = True,
            .Tag = "FormAutoRec_ChkAnnouncements",
            .AccessibleName = Localization.T("FormAutoRec_ChkAnnouncements")
        }

        chkTriggerSound = New CheckBox With {
            .Text = Localization.T("FormAutoRec_ChkTriggerSound"),
            .Left = 20,
            .Top = 80,
            .Width = 520,
            .AutoSize = False,
            .Checked = True,
            .Tag = "FormAutoRec_ChkTriggerSound",
            .AccessibleName = Localization.T("FormAutoRec_ChkTriggerSound")
        }

        ' Independent of the mode: UpdateControlsEnabledState toggles only the inactivity-timeout
        ' row and auto-start, never this checkbox.
        chkDisableSchedules = New CheckBox With {
            .Text = Localization.T("FormAutoRec_ChkDisableSchedules"),
            .Left = 20,
            .Top = 130,
            .Width = 520,
            .AutoSize = False,
            .Checked = True,
            .Tag = "FormAutoRec_ChkDisableSchedules",
            .AccessibleName = Localization.T("FormAutoRec_ChkDisableSchedules")
        }

        lblInactivityTimeout = New Label With {
            .Text = Localization.T("FormAutoRec_LblInactivityTimeout"),
            .Left = 20,
            .Top = 165,
            .AutoSize = True,
            .Tag = "FormAutoRec_LblInactivityTimeout",
            .TabStop = False
        }

        ' 1 to 60 minutes. It starts disabled and is enabled with its label and unit by
        ' UpdateControlsEnabledState when a non-Disabled mode is chosen; that method also forces
        ' it back to 10 when the mode returns to Disabled.
        numInactivityTimeout = New NumericUpDown With {
            .Left = 180,
            .Top = 162,
            .Width = 100,
            .Minimum = 1,
            .Maximum = 60,
            .Value = 10,
            .Increment = 1,
            .AccessibleName = Localization.T("FormAutoRec_LblInactivityTimeout") & ", min",
            .Enabled = False  ' Inizialmente disabilitato
        }

        lblInactivityTimeoutUnit = New Label With {
            .Text = Localization.T("FormAutoRec_UnitMinutes"),
            .Left = 290,
            .Top = 165,
            .AutoSize = True,
            .Tag = "FormAutoRec_UnitMinutes",
            .TabStop = False
        }

        grpAdvanced.Controls.AddRange(New Control() {
            lblPreRoll, numPreRoll, lblPreRollUnit,
            chkAnnouncements, chkTriggerSound, chkDisableSchedules,
            lblInactivityTimeout, numInactivityTimeout, lblInactivityTimeoutUnit
        })

        ' ===== PULSANTI FONDO =====
        btnRestoreDefaults = New Button With {
            .Text = Localization.T("FormAutoRec_BtnRestoreDefaults"),
            .Left = 20,
            .Top = 700,
            .Width = 150,
            .Height = 32,
            .Tag = "FormAutoRec_BtnRestoreDefaults",
            .AccessibleName = Localization.T("FormAutoRec_BtnRestoreDefaults")
        }

        btnOK = New Button With {
            .Text = Localization.T("FormAutoRec_BtnOK"),
            .Left = 380,
            .Top = 700,
            .Width = 100,
            .Height = 32,
            .Tag = "FormAutoRec_BtnOK",
            .AccessibleName = Localization.T("FormAutoRec_BtnOK")
        }

        ' With DialogResult set to Cancel, a click sets the form's DialogResult without any
        ' handler, and as the form's CancelButton it is also clicked by Escape.
        btnCancel = New Button With {
            .Text = Localization.T("FormAutoRec_BtnCancel"),
            .Left = 490,
            .Top = 700,
            .Width = 90,
            .Height = 32,
            .DialogResult = DialogResult.Cancel,
            .Tag = "FormAutoRec_BtnCancel",
            .AccessibleName = Localization.T("FormAutoRec_BtnCancel")
        }

        ' Aggiungi gruppi e pulsanti al form
        Me.Controls.AddRange(New Control() {
            grpMode, grpDetection, grpTest, grpAdvanced,
            btnRestoreDefaults, btnCancel, btnOK
        })

        ' ===== IMPOSTA TAB ORDER LOGICO =====
        ' Ordine: Modalità → Detection → Advanced → Test → Pulsanti

        ' GRUPPI: added as Mode, Detection, Test, Advanced, so Advanced is put before Test here
        grpAdvanced.TabIndex = 2
        grpTest.TabIndex = 3

        ' GRUPPO MODALITÀ (TabIndex 0-1)
        cboMode.TabIndex = 0
        ' Child TabIndex values are compared only inside their own group, so the running 0-15
        ' numbering is for readability. The group indices 0-3, with Mode and Detection taking 0
        ' and 1 from AddRange order, decide which group Tab reaches first, and the bottom buttons
        ' at 13-15 come after all groups.
        chkAutoStart.TabIndex = 1

        ' GRUPPO DETECTION (TabIndex 2-5)
        cboTriggerSource.TabIndex = 2
        trkStartThreshold.TabIndex = 3
        trkStopThreshold.TabIndex = 4
        numStopDelay.TabIndex = 5


        ' GRUPPO ADVANCED (TabIndex 6-10)
        numPreRoll.TabIndex = 6
        chkAnnouncements.TabIndex = 7
        chkTriggerSound.TabIndex = 8
        chkDisableSchedules.TabIndex = 9
        numInactivityTimeout.TabIndex = 10

        ' PULSANTI TEST (TabIndex 11-12)
        btnStartTest.TabIndex = 11
        btnStopTest.TabIndex = 12

        ' PULSANTI FINALE (TabIndex 13-15)
        btnRestoreDefaults.TabIndex = 13
        btnOK.TabIndex = 14
        btnCancel.TabIndex = 15

        ' ===== GESTORI EVENTI TRACKBAR =====
        ' Hook valuechanged per label dB dinamica
        AddHandler trkStartThreshold.ValueChanged, AddressOf TrkStartThreshold_ValueChanged
        ' These handlers do not check isInitializing, so value assignments made by LoadConfigToUI
        ' also rewrite the accessible names and can produce a spoken value.
        AddHandler trkStopThreshold.ValueChanged, AddressOf TrkStopThreshold_ValueChanged

        ' ===== GESTORI EVENTI PULSANTI =====
        ' Hook btnStartTest, btnStopTest
        AddHandler btnStartTest.Click, AddressOf BtnStartTest_Click
        AddHandler btnStopTest.Click, AddressOf BtnStopTest_Click

        '  Hook btnRestoreDefaults
        AddHandler btnRestoreDefaults.Click, AddressOf BtnRestoreDefaults_Click
        ' Hook btnOK con validazione
        AddHandler btnOK.Click, AddressOf BtnOK_Click

        ' Nessun hook per btnCancel - lascia comportamento standard Windows
        ' (non impostare DialogResult manualmente)

        ' ===== GESTORI EVENTI COMBOX =====
        ' Handler per abilitazione dinamica controller basata su modalità
        AddHandler cboMode.SelectedIndexChanged, AddressOf CboMode_SelectedIndexChanged

        Me.ResumeLayout(False)
        ' ResumeLayout(False) skips the pending layout, and this call then runs it once with every
        ' control in place.
        Me.PerformLayout()

        ' ===== IMPOSTA PULSANTI DEFAULT =====
        ' OK default (via standard button mechanism)
        Me.AcceptButton = btnOK

        ' Cancel standard (via Escape key, standard Windows behavior)
        Me.CancelButton = btnCancel

        ' From here on, cboMode changes made by the user reach UpdateControlsEnabledState.
        isInitializing = False
    End Sub


    ' ===== CARICAMENTO E SALVATAGGIO CONFIG =====

    ''' <summary>
    ''' Carica valori da config in controlli UI
    ''' </summary>
    Private Sub LoadConfigToUI()
        ' Blocks the mode-change handler while the combo is set. UpdateControlsEnabledState is
        ' instead called once at the end, after all values are in place.
        isInitializing = True

        ' The Finally clears the flag even when an out-of-range value makes a control assignment
        ' throw, so the mode combo does not stay unresponsive.
        Try
            ' Modalità
            Select Case config.CurrentMode
                ' There is no Case Else, so a mode not listed here leaves the combo on its
                ' previous selection.
                Case AutoRecordingConfiguration.Mode.Disabled
                    cboMode.SelectedIndex = 0
                Case AutoRecordingConfiguration.Mode.AutoStart
                    cboMode.SelectedIndex = 1
                Case AutoRecordingConfiguration.Mode.AutoPause
                    cboMode.SelectedIndex = 2
            End Select

            ' Only the Automatic start behaviour checks the box; any other value leaves it
            ' unchecked.
            chkAutoStart.Checked = (config.StartBehaviorMode = AutoRecordingConfiguration.StartBehavior.Automatic)

            ' Detecion
            Select Case config.TriggerSourceType
                Case AutoRecordingConfiguration.TriggerSource.Mic
                    cboTriggerSource.SelectedIndex = 0
                Case AutoRecordingConfiguration.TriggerSource.LoopbackOnly
                    cboTriggerSource.SelectedIndex = 1
                Case AutoRecordingConfiguration.TriggerSource.Both
                    cboTriggerSource.SelectedIndex = 2
                Case AutoRecordingConfiguration.TriggerSource.AnyMic
                    cboTriggerSource.SelectedIndex = 3
            End Select

            ' CInt rounds half to even: a stored -40.5 becomes -40, while -41.5 becomes -42.
            trkStartThreshold.Value = CInt(config.StartThresholdDb)
            trkStopThreshold.Value = CInt(config.StopThresholdDb)
            numStopDelay.Value = config.StopDelayMs

            ' Advanced
            numPreRoll.Value = config.PreRollMs
            chkAnnouncements.Checked = config.EnableAnnouncements
            chkTriggerSound.Checked = config.PlayTriggerSound
            chkDisableSchedules.Checked = config.DisableInSchedules
            ' For a Disabled mode, the UpdateControlsEnabledState call below overwrites this with
            ' 10 and unchecks auto-start, so the stored values for those two are not shown.
            numInactivityTimeout.Value = config.InactivityTimeoutMinutes

            ' ===== AGGIORNA LABEL dB CON VALORI INIZIALI =====
            lblStartThresholdValue.Text = $"{trkStartThreshold.Value} dB"
            ' Set directly because a TrackBar raises ValueChanged only on an actual change; a
            ' stored -50 stop threshold on a slider already at -50 would otherwise leave the label
            ' unrefreshed.
            lblStopThresholdValue.Text = $"{trkStopThreshold.Value} dB"

            ' Abilita/disabilita controller basato su modalità
            UpdateControlsEnabledState()

        Finally
            isInitializing = False
        End Try
    End Sub


    ''' <summary>
    ''' Salva valori da controlli UI to config
    ''' </summary>
    Private Sub SaveUIToConfig()
        ' Mirrors the item order built in InitializeControls. With no Case Else, a SelectedIndex
        ' of -1 leaves CurrentMode as it was.
        Select Case cboMode.SelectedIndex
            Case 0
                config.CurrentMode = AutoRecordingConfiguration.Mode.Disabled

            Case 1
                config.CurrentMode = AutoRecordingConfiguration.Mode.AutoStart

            Case 2
                config.CurrentMode = AutoRecordingConfiguration.Mode.AutoPause
        End Select

        ' Manual is stored whenever the box is unchecked, including when the Disabled mode forced
        ' it off.
        If chkAutoStart.Checked Then
            config.StartBehaviorMode = AutoRecordingConfiguration.StartBehavior.Automatic
        Else
            config.StartBehaviorMode = AutoRecordingConfiguration.StartBehavior.Manual
        End If

        ' Detecion
        Select Case cboTriggerSource.SelectedIndex
            Case 0 : config.TriggerSourceType = AutoRecordingConfiguration.TriggerSource.Mic
            Case 1 : config.TriggerSourceType = AutoRecordingConfiguration.TriggerSource.LoopbackOnly
            Case 2 : config.TriggerSourceType = AutoRecordingConfiguration.TriggerSource.Both
            Case 3 : config.TriggerSourceType = AutoRecordingConfiguration.TriggerSource.AnyMic
        End Select

        ' The sliders hold integers, so a threshold that passes through this dialog loses any
        ' fractional dB it had.
        config.StartThresholdDb = trkStartThreshold.Value
        config.StopThresholdDb = trkStopThreshold.Value
        config.StopDelayMs = CInt(numStopDelay.Value)



        ' Advanced
        config.PreRollMs = CInt(numPreRoll.Value)
        config.EnableAnnouncements = chkAnnouncements.Checked
        config.PlayTriggerSound = chkTriggerSound.Checked
        config.DisableInSchedules = chkDisableSchedules.Checked
        ' The timeout is saved even in Disabled mode, where UpdateControlsEnabledState has reset
        ' it to 10.
        config.InactivityTimeoutMinutes = CInt(numInactivityTimeout.Value)
    End Sub

    ''' <summary>
    ''' Abilita/disabilita controller in base alla modalità e auto-start selezionati
    ''' </summary>
    Private Sub UpdateControlsEnabledState()
        ' Auto-recording è ATTIVO se NON è "Disabled"
        Dim isAutoRecordingActive As Boolean = (cboMode.SelectedIndex > 0)

        ' ===== DISABILITA AUTO-START QUANDO AUTO-RECORDING È OFF =====
        chkAutoStart.Enabled = isAutoRecordingActive


        ' ===== INACTIVITY TIMEOUT: DIPENDE DALLA MODALITÀ AUTO-RECORDING =====
        ' Si abilita solo se auto-recording è attivo (non Disabled)
        Dim shouldEnableTimeout As Boolean = isAutoRecordingActive

        ' Solo i controlli dell'Inactivity Timeout (NON il chkDisableSchedules)
        lblInactivityTimeout.Enabled = shouldEnableTimeout
        ' The label and unit are toggled with the field so the whole row greys out together.
        numInactivityTimeout.Enabled = shouldEnableTimeout
        lblInactivityTimeoutUnit.Enabled = shouldEnableTimeout

        ' ===== RESET VALORI QUANDO DISABILITATO =====
        If Not isAutoRecordingActive Then
            ' Auto-start: resetta a default
            chkAutoStart.Checked = False

            ' Inactivity Timeout: resetta a valore default
            numInactivityTimeout.Value = 10
        End If

    End Sub

    ''' <summary>
    ''' Gestisce il cambio di modalità
    ''' </summary>
    Private Sub CboMode_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' Aggiorna stato controller quando mode combobox cambia
        If Not isInitializing Then
            ' During LoadConfigToUI the flag holds this back; that method calls
            ' UpdateControlsEnabledState itself once every value has been set.
            UpdateControlsEnabledState()
        End If
    End Sub


    ' ===== GESTORI EVENTI TRACKBAR =====

    ''' <summary>
    ''' Aggiorna label dB quando slider Start Threshold cambia
    ''' </summary>
    Private Sub TrkStartThreshold_ValueChanged(sender As Object, e As EventArgs)
        ' Each change refreshes the visible label and accessible name on every call; only the
        ' speech below is throttled.
        Dim value As Integer = trkStartThreshold.Value
        Dim dbText As String = $"{value} dB"

        ' Aggiorna label visuale
        lblStartThresholdValue.Text = dbText

        ' Aggiorna anche AccessibleName per accessibilità
        If TypeOf trkStartThreshold Is AccessibleTrackBar Then
            ' Screen readers then read the localized start-threshold label followed by the value,
            ' for example "-35 dB".
            trkStartThreshold.CustomAccessibleName = Localization.T("FormAutoRec_LblStartThreshold") & " " & dbText
        End If

        ' ===== ANNUNCIO SINTESI VOCALE (CON THROTTLING) =====
        Dim currentTime As DateTime = DateTime.Now
        ' lastSliderAnnounce starts at DateTime.MinValue, so the first change after the form opens
        ' is always spoken.
        If (currentTime - lastSliderAnnounce).TotalMilliseconds >= SLIDER_ANNOUNCE_THROTTLE_MS Then
            ' SpeakAction is optional; when the host leaves it Nothing, the null-conditional call
            ' skips speech and nothing else changes.
            SpeakAction?.Invoke(dbText)
            lastSliderAnnounce = currentTime
        End If
    End Sub

    ''' <summary>
    ''' Aggiorna label dB quando slider Stop Threshold cambia
    ''' </summary>
    Private Sub TrkStopThreshold_ValueChanged(sender As Object, e As EventArgs)
        ' Same steps as the start-threshold handler, for the stop slider's label and accessible
        ' name.
        Dim value As Integer = trkStopThreshold.Value
        Dim dbText As String = $"{value} dB"

        ' Aggiorna label visuale
        lblStopThresholdValue.Text = dbText

        ' Aggiorna anche AccessibleName per accessibilità
        If TypeOf trkStopThreshold Is AccessibleTrackBar Then
            trkStopThreshold.CustomAccessibleName = Localization.T("FormAutoRec_LblStopThreshold") & " " & dbText
        End If

        ' ===== ANNUNCIO SINTESI VOCALE (CON THROTTLING) =====
        Dim currentTime As DateTime = DateTime.Now
        ' Shares lastSliderAnnounce with the start slider, so alternating between the sliders
        ' within 300 ms speaks only the first change.
        If (currentTime - lastSliderAnnounce).TotalMilliseconds >= SLIDER_ANNOUNCE_THROTTLE_MS Then
            SpeakAction?.Invoke(dbText)
            lastSliderAnnounce = currentTime
        End If
    End Sub

    ' ===== GESTORI EVENTI PULSANTI =====

    Private Sub BtnStartTest_Click(sender As Object, e As EventArgs)
        ' Avvia test trigger rilevazione
        Try
            ' Verifica se dialog è aperto come non-modale da Form1
            Dim form1 As Form1 = TryCast(Me.Owner, Form1)
            ' The test runs only when the dialog's Owner is Form1. A missing owner gets the same
            ' warning as a missing microphone.
            If form1 Is Nothing Then
                MessageBox.Show(Me,
                    Localization.T("FormAutoRec_MsgNeedMicSelected"),
                    Localization.T("App_Title"),
                    MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            ' Ottieni microfono selezionato da Form1
            Dim micDevice As MMDevice = GetMicrophoneFromMainForm()
            ' GetMicrophoneFromMainForm returns Nothing for any missing owner, field, selection or
            ' Device property, and for any exception, so every such case ends at this one warning.
            If micDevice Is Nothing Then
                MessageBox.Show(Me,
                    Localization.T("FormAutoRec_MsgNeedMicSelected"),
                    Localization.T("App_Title"),
                    MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            ' Crea TriggerDetector con valori temporanei (per test sliders)
            testDetector = New TriggerDetector(
                trkStartThreshold.Value,
                trkStopThreshold.Value,
                CInt(numStopDelay.Value)
            )


            ' Collega eventi
            AddHandler testDetector.TriggerActivated, AddressOf OnTestTriggerActivated
            ' Handlers are attached before recording starts, so the first captured buffer can
            ' already raise a trigger.
            AddHandler testDetector.TriggerReleased, AddressOf OnTestTriggerReleased

            ' Crea WasapiCapture (microfono)
            testCapture = New WasapiCapture(micDevice, False, 50)


            ' Allarga buffer per evitare "An attempt was made to move the position before the beginning of the stream"
            testBuffer = New Single(95999) {}  ' ~1 secondo @ 48kHz stereo


            ' Collega handler DataAvailable
            AddHandler testCapture.DataAvailable, AddressOf OnTestDataAvailable

            ' Crea Timer per aggiornare UI
            testTimer = New Timer()
            ' With the 500 ms gate in OnTestTimerTick, speech happens at most about every 16 ticks
            ' (16 × 33 = 528 ms), while the meter updates on every tick.
            testTimer.Interval = 33 ' 30fps
            AddHandler testTimer.Tick, AddressOf OnTestTimerTick

            ' Avvia capture e timer
            testCapture.StartRecording()
            ' The timer is started only after capture has begun; until the first callback fills
            ' testBuffer it reads zeros.
            testTimer.Start()

            ' Aggiorna UI
            btnStartTest.Enabled = False
            ' The swapped buttons keep a second start from creating another capture over the
            ' running one.
            btnStopTest.Enabled = True
            lblTestStatus.Text = ""
            lblTestLevel.Text = Localization.T("FormAutoRec_TestIdle")

            ' Reached only when capture and timer both started without throwing.
            Logger.Info("Test trigger avviato", "FormAutoRec")

        Catch ex As Exception
            MessageBox.Show(Me,
                $"Errore avvio test: {ex.Message}",
                Localization.T("App_Title"),
                MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' StopTestTrigger releases whatever was created before the failure and re-enables
            ' Start, since each of its steps first checks its field for Nothing.
            StopTestTrigger()
        End Try
    End Sub

    ''' <summary>
    ''' The same cleanup also runs on a failed start.
    ''' </summary>
    Private Sub BtnStopTest_Click(sender As Object, e As EventArgs)
        ' Ferma test trigger rilevazione
        StopTestTrigger()
    End Sub

    ''' <summary>
    ''' SetDefaults changes only the in-memory config. Stored settings stay as they were until OK
    ''' calls SaveToSettings, so Cancel after restoring keeps the old settings.
    ''' </summary>
    Private Sub BtnRestoreDefaults_Click(sender As Object, e As EventArgs)
        ' Ripristina tutti i valori ai default
        config.SetDefaults()
        ' Reloading runs UpdateControlsEnabledState too, so the enabled state follows the default
        ' mode.
        LoadConfigToUI()

        ' Sintesi vocale
        SpeakAction?.Invoke(Localization.T("FormAutoRec_MsgDefaultsRestored"))
    End Sub

    ''' <summary>
    ''' btnOK carries no DialogResult: the form closes with OK only once the values are valid and saved,
    ''' so a refused OK keeps it open with the entries.
    ''' </summary>
    Private Sub BtnOK_Click(sender As Object, e As EventArgs)
        ' ===== VALIDAZIONE PRE-SALVATAGGIO =====
        ' Raccogli valori UI e verifica validità prima di chiudere form

        ' Salva valori temporanei nel config
        SaveUIToConfig()

        ' Valida prima di chiudere
        If Not config.IsValid() Then
            ' The message text comes from the configuration, so validation rules and wording live
            ' in AutoRecordingConfiguration.
            Dim errorMsg As String = config.GetValidationError()
            MessageBox.Show(Me,
                           errorMsg,
                           Localization.T("App_Title"),
                           MessageBoxButtons.OK, MessageBoxIcon.Warning)

            ' Returning keeps the dialog open with the user's entries. config already holds those
            ' values in memory, but settings are untouched.
            Return
        End If

        ' Se valido, salva definitivamente in AppSettings
        config.SaveToSettings()
        ' For a form shown with ShowDialog, setting DialogResult closes it, and the caller sees OK
        ' only after a successful save.
        Me.DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' Gestisce FormClosing - Cleanup test se attivo e form chiuso
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Se test ancora attivo quando form viene chiusa (Cancel/OK), fermalo
        Try
            ' Capture and timer each sit in their own Try with an empty Catch, so an error
            ' stopping the capture still lets the timer be disposed and the form close.
            If testCapture IsNot Nothing Then
                ' Recording is stopped before Dispose, and the field is set to Nothing so later
                ' checks see no active capture.
                testCapture.StopRecording()
                testCapture.Dispose()
                testCapture = Nothing
            End If
        Catch : End Try

        Try
            If testTimer IsNot Nothing Then
                testTimer.Stop()
                testTimer.Dispose()
                testTimer = Nothing
            End If
        Catch : End Try

        ' The base call raises FormClosing for any other subscribers, after the test resources are
        ' released.
        MyBase.OnFormClosing(e)
    End Sub

    ' ===== METODI HELPER =====

    ''' <summary>
    ''' Recupera il microfono selezionato dal Form1
    ''' </summary>
    Private Function GetMicrophoneFromMainForm() As MMDevice
        ' Prova a recuperare cboMic da Form1 usando riflessione
        Try
            ' Repeats the owner check made by BtnStartTest_Click, so the function also returns
            ' Nothing when called on its own.
            Dim form1 As Form1 = TryCast(Me.Owner, Form1)
            If form1 Is Nothing Then Return Nothing

            ' Accedi al ComboBox cboMic tramite riflessione
            Dim cboMicField As FieldInfo = form1.GetType().GetField("cboMic", BindingFlags.NonPublic Or BindingFlags.Instance)
            ' The field is looked up by the name cboMic among private instance fields; if Form1
            ' has no field with that name, the lookup fails and this returns Nothing.
            If cboMicField Is Nothing Then Return Nothing

            Dim cboMic As ComboBox = TryCast(cboMicField.GetValue(form1), ComboBox)
            ' Nothing is returned when the field holds no ComboBox or no microphone is selected.
            If cboMic Is Nothing OrElse cboMic.SelectedItem Is Nothing Then Return Nothing

            ' Ottieni la proprietà Device dall'oggetto selezionato tramite riflessione
            Dim selectedItem As Object = cboMic.SelectedItem
            ' GetProperty with only a name finds public properties; a selected item without a
            ' public Device property gives Nothing.
            Dim deviceProperty As PropertyInfo = selectedItem.GetType().GetProperty("Device")
            If deviceProperty Is Nothing Then Return Nothing

            ' TryCast yields Nothing when Device holds something other than an MMDevice.
            Return TryCast(deviceProperty.GetValue(selectedItem), MMDevice)

        Catch ex As Exception
            ' Exceptions are logged and mapped to Nothing, so the caller shows its usual warning
            ' instead of an error.
            Logger.Error($"Errore get mic: {ex.Message}", "FormAutoRec")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Callback per dati audio dal microfono durante test
    ''' </summary>
    Private Sub OnTestDataAvailable(sender As Object, e As WaveInEventArgs)
        ' Callback per dati audio dal microfono durante test
        Try
            ' Skips empty callbacks and callbacks that arrive after StopTestTrigger has cleared
            ' testDetector.
            If testDetector Is Nothing OrElse e.BytesRecorded = 0 Then Return

            ' Converti buffer audio to single samples
            Dim samples As Integer = e.BytesRecorded \ 4
            ' Byte count divided by 4 gives the number of 4-byte samples. A 19200-byte callback
            ' gives 4800 samples, far below the 96000 allocated at start, so no reallocation; a
            ' larger callback replaces the array with one of exactly that length.
            If testBuffer Is Nothing OrElse testBuffer.Length < samples Then
                ReDim testBuffer(samples - 1)
            End If

            ' BlockCopy reinterprets the raw bytes as Single values, treating the capture as
            ' 32-bit float. ProcessBuffer then receives the sample count as the number of valid
            ' entries, along with the capture's channel count.
            Buffer.BlockCopy(e.Buffer, 0, testBuffer, 0, e.BytesRecorded)

            ' Processa buffer con trigger detector
            testDetector.ProcessBuffer(testBuffer, samples, testCapture.WaveFormat.Channels)

        Catch ex As Exception
            Logger.Error($"Errore test data: {ex.Message}", "FormAutoRec")
        End Try
    End Sub

    Private Sub OnTestTimerTick(sender As Object, e As EventArgs)
        ' Tick timer GUI - aggiorna livelli audio UI e sintesi vocale
        Try
            ' testBuffer stays Nothing until the first test starts.
            If testBuffer Is Nothing Then Return

            ' Calcola peak amplitude
            Dim peakLevel As Single = 0
            ' Scans at most indices 0 to 1000 across interleaved channels: 1001 entries for the
            ' 96000-entry buffer, or the whole array if it is shorter.
            For i As Integer = 0 To Math.Min(testBuffer.Length - 1, 1000) ' Sample primi 1001 punti
                Dim absValue As Single = Math.Abs(testBuffer(i))
                If absValue > peakLevel Then
                    peakLevel = absValue
                End If
            Next

            ' Converti peak linearly to dB (-60 dB basso, 0 dB alto)
            Dim peakDb As Single = If(peakLevel > 0, 20.0F * CSng(Math.Log10(CDbl(peakLevel))), -90.0F)

            ' Scala per progressbar: da -60 dB a 0 dB
            Dim displayLevel As Integer = CInt(Math.Max(0.0, Math.Min(100.0, (peakDb + 60.0F) / 60.0 * 100.0)))
            ' Worked example: a peak of 0.1 gives -20 dB, then (-20 + 60) / 60 × 100 ≈ 66.7, shown
            ' as 67. Silence gives -90 dB, clamped to 0; a peak above 1.0 gives a positive dB,
            ' clamped to 100.
            pbarTestLevel.Value = displayLevel

            ' ===== SINTESI VOCALE LIVELLO ATTUALE (OGNI 500 MS) =====
            Static lastSpeakTime As DateTime = DateTime.MinValue
            ' lastSpeakTime is a Static local, so it keeps its value between ticks and across test
            ' sessions on the same form; a test started within 500 ms of the last spoken level
            ' begins silently.
            Dim currentTime As DateTime = DateTime.Now

            ' Aggiorna label UI sempre
            lblTestLevel.Text = String.Format(Localization.T("FormAutoRec_LblCurrentLevel"), peakDb)

            ' Annuncia audio al massimo ogni 500 ms
            If (currentTime - lastSpeakTime).TotalMilliseconds > 500 Then
                ' CInt rounds to the nearest integer, half to even; with silence, "-90" is spoken.
                Dim dbValue As Integer = CInt(peakDb)
                SpeakAction?.Invoke($"{dbValue}")
                ' Updated only when speech is attempted, so the 500 ms gap counts from the last
                ' announcement.
                lastSpeakTime = currentTime
            End If

        Catch ex As Exception
            Logger.Error($"Errore test timer: {ex.Message}", "FormAutoRec")
        End Try
    End Sub

    Private Sub OnTestTriggerActivated()
        Try
            ' BeginInvoke needs a window handle; without one, the call is skipped and this trigger
            ' event is dropped instead of throwing.
            If Me.IsHandleCreated Then
                ' The update is queued to the UI thread, so the caller raising the event does not
                ' wait for the label, speech and beep.
                Me.BeginInvoke(New Action(Sub()
                                              ' Mostra "TRIGGERATO" con testo rosso in grassetto
                                              lblTestStatus.Text = Localization.T("FormAutoRec_TestTriggered")
                                              ' The label was created green; this turns it red for
                                              ' the triggered state.
                                              lblTestStatus.ForeColor = Color.Red

                                              ' Annuncia con sintesi vocale
                                              SpeakAction?.Invoke(Localization.T("FormAutoRec_TestTriggered"))

                                              ' Riproduci suono di feedback
                                              Try
                                                  ' Any exception from the beep is ignored, so the
                                                  ' label change and speech already done are kept.
                                                  Console.Beep(800, 100)
                                              Catch : End Try
                                          End Sub))
            End If
        Catch ex As Exception
            ' Only errors from the queueing itself land here; errors inside the queued lambda run
            ' later on the UI thread.
            Logger.Error($"Errore OnTestTriggerActivated: {ex.Message}", "FormAutoRec")
        End Try
    End Sub

    Private Sub OnTestTriggerReleased()

        Try
            If Me.IsHandleCreated Then
                ' Clears the status text and announces the idle text, the same text lblTestLevel
                ' shows when no test runs.
                Me.BeginInvoke(New Action(Sub()
                                              ' Nascondi "TRIGGERATO"
                                              lblTestStatus.Text = ""

                                              ' Annuncia con sintesi vocale
                                              SpeakAction?.Invoke(Localization.T("FormAutoRec_TestIdle"))
                                          End Sub))
            End If
        Catch ex As Exception
            ' Logged only, like the activation handler, so a failed queue does not interrupt the
            ' detector.
            Logger.Error($"Errore OnTestTriggerReleased: {ex.Message}", "FormAutoRec")
        End Try
    End Sub

    ''' <summary>
    ''' Ends a test from the Stop button, from a failed start, or when nothing has started yet;
    ''' fields already Nothing are skipped.
    ''' </summary>
    Private Sub StopTestTrigger()
        ' Ferma test trigger rilevazione e cleanup risorse
        Try
            ' Ferma timer
            If testTimer IsNot Nothing Then
                ' The timer stops first, so the meter stops reading testBuffer before capture
                ' ends.
                testTimer.Stop()
                testTimer.Dispose()
                testTimer = Nothing
            End If

            ' Ferma capture e rimuovi event handler
            If testCapture IsNot Nothing Then
                ' The handler is detached before StopRecording, so no further buffers reach the
                ' detector while recording stops.
                RemoveHandler testCapture.DataAvailable, AddressOf OnTestDataAvailable
                ' StopRecording comes before Dispose, and the field is cleared so a later start
                ' creates a fresh capture.
                testCapture.StopRecording()
                testCapture.Dispose()
                testCapture = Nothing
            End If

            ' Distruggi detector e rimuovi event handler
            If testDetector IsNot Nothing Then
                ' Handlers are removed before the reference is dropped, so a released detector can
                ' no longer update this form.
                RemoveHandler testDetector.TriggerActivated, AddressOf OnTestTriggerActivated
                RemoveHandler testDetector.TriggerReleased, AddressOf OnTestTriggerReleased
                ' testBuffer is left in place; with the timer gone, nothing reads it until the
                ' next test.
                testDetector = Nothing
            End If

            ' Aggiorna UI
            btnStartTest.Enabled = True
            ' Restores the buttons to the state InitializeControls set, so Start is usable again.
            btnStopTest.Enabled = False
            ' The meter and both labels return to idle.
            pbarTestLevel.Value = 0
            lblTestLevel.Text = Localization.T("FormAutoRec_TestIdle")
            lblTestStatus.Text = ""

            ' Reached only when every step above completed.
            Logger.Info("Test trigger fermato", "FormAutoRec")

        Catch ex As Exception
            ' All steps share one Try, so an exception in an early step skips the later ones and
            ' is only logged.
            Logger.Error($"Errore stop test: {ex.Message}", "FormAutoRec")
        End Try
    End Sub

End Class
