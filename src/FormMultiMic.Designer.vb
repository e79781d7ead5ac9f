Partial Class FormMultiMic
    Inherits System.Windows.Forms.Form

    Private lblPrimaryMic As Label
    Private lblPrimaryMicName As Label
    Private lblInfo As Label
    Private lstMicrophones As CheckedListBox
    Private grpConfig As GroupBox
    Private lblSelectedDevice As Label
    Private lblVolume As Label
    Private trkVolume As TrackBar
    Private lblVolumeValue As Label
    Private lblLatency As Label
    Private numLatency As NumericUpDown
    Private chkMute As CheckBox
    Private btnOK As Button
    Private btnCancel As Button
    Private btnDisable As Button
End Class
