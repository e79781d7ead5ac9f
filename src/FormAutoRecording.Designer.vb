Partial Class FormAutoRecording

    ' ===== CONTROLLI UI =====

    ' Gruppo: Modalità
    Private grpMode As GroupBox
    Private lblMode As Label
    Private cboMode As ComboBox
    Private chkAutoStart As CheckBox

    ' Gruppo: Rilevazione Trigger
    Private grpDetection As GroupBox
    Private lblTriggerSource As Label
    Private cboTriggerSource As ComboBox
    Private lblStartThreshold As Label
    Private trkStartThreshold As AccessibleTrackBar
    Private lblStartThresholdValue As Label
    Private lblStopThreshold As Label
    Private trkStopThreshold As AccessibleTrackBar
    Private lblStopThresholdValue As Label
    Private lblStopDelay As Label
    Private numStopDelay As NumericUpDown
    Private lblStopDelayUnit As Label

    ' Gruppo: Test Trigger
    Private grpTest As GroupBox
    Private btnStartTest As Button
    Private btnStopTest As Button
    Private pbarTestLevel As ProgressBar
    Private lblTestLevel As Label
    Private lblTestStatus As Label

    ' Gruppo: Opzioni Avanzate
    Private grpAdvanced As GroupBox
    Private lblPreRoll As Label
    Private numPreRoll As NumericUpDown
    Private lblPreRollUnit As Label
    Private chkAnnouncements As CheckBox
    Private chkTriggerSound As CheckBox
    Private chkDisableSchedules As CheckBox
    Private lblInactivityTimeout As Label
    Private numInactivityTimeout As NumericUpDown
    Private lblInactivityTimeoutUnit As Label

    ' Pulsanti fondo
    Private btnRestoreDefaults As Button
    Private btnCancel As Button
    Private btnOK As Button

End Class
